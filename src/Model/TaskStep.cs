/*
 * A checklist step of a task with a title and completion state; TaskItem listens for its Completed
 * changes.
 */
using Aufgaben.Base;

namespace Aufgaben.Model
{
	public class TaskStep : ViewModelBase
	{
		private bool _completed;
		private DateTime? _completedAt;
		private string _title = string.Empty;

		public bool Completed
		{
			get => _completed;
			set
			{
				// Checking stamps the current time. Unchecking keeps the old stamp, so callers
				// clear CompletedAt themselves.
				SetProperty(ref _completed, value);
				if (value)
					CompletedAt = DateTime.Now;
			}
		}

		public DateTime? CompletedAt
		{
			get => _completedAt;
			set => SetProperty(ref _completedAt, value);
		}

		public string Title
		{
			get => _title;
			set => SetProperty(ref _title, value);
		}

		/// <summary>
		/// CompletedAt is assigned after Completed, so the copied time replaces the stamp the
		/// setter made.
		/// </summary>
		public TaskStep Clone() => new TaskStep
		{
			Title = Title,
			Completed = Completed,
			CompletedAt = CompletedAt
		};

		public override string ToString() =>
			$"{Title} (Completed: {Completed}, CompletedAt: {CompletedAt})";

		public void UpdateFrom(TaskStep step)
		{
			Title = step.Title;
		}
	}
} // Ende namespace Aufgaben.Model
