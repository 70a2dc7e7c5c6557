/*
 * Creates a new open task with a fresh id and the current creation time.
 */
namespace Aufgaben.Model;

public static class TasksFactory
{
	public static TaskItem CreateTaskItem(string title) =>
		new()
		{
			TaskId = Guid.NewGuid(),
			Title = title,
			CreatedDate = DateTimeOffset.Now,
			Status = AufgabenStatus.Neu
		};
}
