using LiteDB;

namespace Aufgaben.Model;

/// <summary>
/// Persistable template for creating new <see cref="TaskItem"/>s (title, notes, priority, tags, steps, links).
/// </summary>
public class TaskTemplate
{
	[BsonId] public Guid TemplateId { get; set; }

	public string Name { get; set; } = string.Empty;

	public string Title { get; set; } = string.Empty;
	public string Notes { get; set; } = string.Empty;
	public int Priority { get; set; }
	public bool DeleteTaskOnFinish { get; set; }
	public DateTimeOffset CreatedDate { get; set; }
	public List<string> Tags { get; set; } = new();
	public List<TaskStep> Steps { get; set; } = new();
	public List<Link> Links { get; set; } = new();

	/// <summary>Short human-readable summary listing how many steps/links/tags the template contains.</summary>
	[BsonIgnore]
	public string ContentSummary
	{
		get
		{
			var parts = new List<string>();
			if (Steps.Count > 0)
				parts.Add($"{Steps.Count} {(Steps.Count == 1 ? "Schritt" : "Schritte")}");
			if (Links.Count > 0)
				parts.Add($"{Links.Count} {(Links.Count == 1 ? "Link" : "Links")}");
			if (Tags.Count > 0)
				parts.Add($"{Tags.Count} {(Tags.Count == 1 ? "Tag" : "Tags")}");
			// The dash marks a template with no steps, links or tags.
			return parts.Count > 0 ? string.Join(", ", parts) : "—";
		}
	}

	/// <summary>Captures the current content of a task as a template (clean state: no dates, state, IDs).</summary>
	public static TaskTemplate FromTask(TaskItem task, string name) => new()
	{
		TemplateId = Guid.NewGuid(),
		Name = name.Trim(),
		Title = task.Title,
		Notes = task.Notes,
		Priority = task.Priority,
		DeleteTaskOnFinish = task.DeleteTaskOnFinish,
		CreatedDate = DateTimeOffset.Now,
		Tags = task.TagsStorage.ToList(),
		Steps = task.StepsStorage.Select(step => new TaskStep { Title = step.Title }).ToList(),
		Links = task.LinksStorage.Select(link => link.Clone()).ToList()
	};

	/// <summary>Creates a new task from this template (steps and links are cloned so the task is independent).</summary>
	public TaskItem CreateTask()
	{
		// Goes through AddTag, AddStep and AddLink so storage, collections and event subscriptions
		// stay in sync. AddTag also drops tags that are blank or duplicates regardless of case.
		var task = TasksFactory.CreateTaskItem(Title);
		task.Notes = Notes;
		task.Priority = Priority;
		task.DeleteTaskOnFinish = DeleteTaskOnFinish;
		foreach (var tag in Tags)
			task.AddTag(tag);
		foreach (var step in Steps)
			task.AddStep(new TaskStep { Title = step.Title });
		foreach (var link in Links)
			task.AddLink(link.Clone());
		return task;
	}

	public override string ToString() => $"{Name} → {Title}";
}
