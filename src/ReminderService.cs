using Aufgaben.Classes;
using Aufgaben.Model;
using Aufgaben.View;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Media;
using System.Windows.Data;
using System.Windows.Threading;

namespace Aufgaben
{
	/// <summary>
	/// Background service that periodically scans for tasks with due reminders
	/// and manages the lifetime of the <see cref="ReminderView"/> window.
	/// </summary>
	/// <remarks>
	/// <para>
	/// The service polls every five seconds (via <see cref="DispatcherTimer"/>) and
	/// checks each task for a due reminder. Tasks whose reminder time has passed are
	/// added to the <see cref="DueReminders"/> collection, which drives the WPF reminder
	/// window display.
	/// </para>
	/// <para>
	/// A system sound is played when new reminders appear. If the user closes the
	/// reminder window, the timer is temporarily stopped and restarted after the
	/// configured snooze delay (see <see cref="Model.Settings.SnoozeReminderWindowOnClose"/>).
	/// </para>
	/// </remarks>
	public class ReminderService
	{
		/// <summary>
		/// The repository that provides access to all tasks.
		/// </summary>
		private readonly ITaskRepository _repo;

		/// <summary>
		/// A reference to the full, mutable collection of all tasks loaded in the
		/// main view. Passed to the reminder window so that it works on the same
		/// task instances that the main view displays.
		/// </summary>
		private readonly ObservableCollection<TaskItem> _allTasks;

		/// <summary>
		/// Performs the same "set-status-and-handle-follow-ups" logic as the main view.
		/// Passed to the reminder window so that its "Done" / "Cancel" buttons behave
		/// identically to the same buttons in the main view.
		/// </summary>
		private readonly Action<TaskItem> _setDoneWithFollowUps;

		/// <summary>
		/// Creates (or updates) the "remind-me-again" follow-up task.
		/// Passed to the reminder window.
		/// </summary>
		private readonly Action<TaskItem> _addFollowUp;

		/// <summary>
		/// Deletes the "remind-me-again" follow-up task linked to the given task
		/// if one exists. Passed to the reminder window.
		/// </summary>
		private readonly Action<TaskItem> _removeFollowUp;

		/// <summary>
		/// Observable collection of tasks whose reminder date has passed.
		/// The <see cref="ReminderView"/> data-binds to this list.
		/// </summary>
		public ObservableCollection<TaskItem> DueReminders { get; } = new();

		/// <summary>
		/// Initialises the reminder service, subscribes to delete events, starts the
		/// five-second polling timer, and computes an initial set of due reminders.
		/// </summary>
		/// <param name="repo">The task repository. Delete events cause due tasks to be removed from <see cref="DueReminders"/>.</param>
		/// <param name="settings">Application settings used to determine sound behaviour and snooze timing.</param>
		/// <param name="allTasks">
		/// Optional reference to the main view's complete task list, handed to the
		/// reminder window so that it shares the same task instances.
		/// </param>
		/// <param name="setDoneWithFollowUps">
		/// Optional callback that performs the full "set-done / cancel" logic
		/// in the same way the main view's "Done" and "Cancel" buttons do.
		/// </param>
		/// <param name="addFollowUp">
		/// Optional callback that creates (or updates) a "remind-me-again"
		/// follow-up task.
		/// </param>
		/// <param name="removeFollowUp">
		/// Optional callback that deletes the "remind-me-again" follow-up task
		/// linked to the given task (if one exists).
		/// </param>
		public ReminderService(ITaskRepository repo, Settings settings, ObservableCollection<TaskItem>? allTasks = null,
			Action<TaskItem>? setDoneWithFollowUps = null, Action<TaskItem>? addFollowUp = null, Action<TaskItem>? removeFollowUp = null)
		{
			_repo = repo;
			_settings = settings;
			_allTasks = allTasks;
			_setDoneWithFollowUps = setDoneWithFollowUps;
			_addFollowUp = addFollowUp;
			_removeFollowUp = removeFollowUp;

			// The repository's delete event drops the task here directly; the handler subscribed
			// in Refresh stays attached to that instance.
			_repo.TaskDeleted += (s, e) =>
			{
				DueReminders.Remove(e);
			};
			DueReminders.CollectionChanged += (s, e) =>
			{
				// Emptying the list closes the window as a programmatic close, so _closedByUser is
				// cleared first and the Closed handler starts no snooze.
				if (DueReminders.Count == 0 && _reminderView is not null)
				{
					_closedByUser = false;
					_reminderView.Close();
					_reminderView = null;
				}
				else if (DueReminders.Count > 0 && _reminderView is not null && !_reminderView.IsActive)
				{
					_reminderView.SetWindowPosition();
				}
			};
			// Five seconds between polls, so a reminder appears at most about five seconds after
			// its time passes while the timer runs.
			_timer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(5) };
			_timer.Tick += (s, e) =>
			{
				Refresh();
			};
			_timer.Start();
			// The first check runs immediately instead of waiting for the first tick, so reminders
			// already due at startup show at once.
			Refresh();
			UpdateSorting();

			// The snooze ends by re-enabling the timer; the next tick then recreates the window if
			// reminders are still due.
			_delayShowReminder.OnRaise += (s, e) =>
			{
				 _timer.IsEnabled = true;
			};
		}

		/// <summary>
		/// The dispatcher-driven timer that fires every five seconds to refresh
		/// the due-reminder list.
		/// </summary>
		private readonly DispatcherTimer _timer;

		/// <summary>Interval (in polling ticks) after which the topmost property is momentarily toggled off and back on to recover from another window grabbing it.</summary>
		private const int TopMostResetInterval = 100;

		/// <summary>Flag set when task properties change, indicating that the collection needs re-sorting.</summary>
		private bool _isDirty = false;

		/// <summary>Timer that defers re-displaying the reminder window after the user closes it.</summary>
		private readonly TimerNotifier _delayShowReminder = new TimerNotifier(TimeSpan.FromMinutes(10));

		/// <summary>The reminder window instance, or <c>null</c> when no window is currently shown.</summary>
		private ReminderView? _reminderView;

		/// <summary>Tracks whether the current reminder-window close was initiated by the user (as opposed to programmatic close).</summary>
		private bool _closedByUser = true;

		/// <summary>Application settings used for sound / snooze behaviour.</summary>
		private Settings? _settings;

		/// <summary>Consecutive poll counter used to periodically reset the topmost flag.</summary>
		private int _topMostCount = 0;

		/// <summary>
		/// Queries the repository for tasks with due reminders, updates the
		/// <see cref="DueReminders"/> collection, plays a sound when new reminders
		/// appear, and shows / recovers the reminder window.
		/// </summary>
		private void Refresh()
		{
			// Reference equality decides membership below, so the repository is expected to hand
			// back the same TaskItem instances on each call.
			var due = _repo.GetAll()
				.Where(t => t.HasDueReminder)
				.OrderByDescending(t => t.Priority)
				.ThenBy(t => t.ReminderDate)
				.ToList();

			// Remove reminders that are no longer due
			for (int i = DueReminders.Count - 1; i >= 0; i--)
			{
				if (!due.Contains(DueReminders[i]))
				{
					// Unsubscribing before removal keeps a task that has left the list from
					// flagging it dirty later.
					DueReminders[i].PropertyChanged -= TaskItem_PropertyChanged;
					DueReminders.RemoveAt(i);
				}
			}

			// Add new due reminders
			bool hasNewReminders = false;
			foreach (var task in due)
			{
				if (!DueReminders.Contains(task))
				{
					DueReminders.Add(task);
					task.PropertyChanged += TaskItem_PropertyChanged;
					hasNewReminders = true;
				}
			}

			// Sound plays only when a task joins the list, not on every tick while the same
			// reminders stay due.
			if (hasNewReminders)
			{
				// Play sound if enabled
				if (_settings?.ReminderSoundEnabled ?? true)
				{
					SystemSounds.Exclamation.Play();
				}
			}

			if (DueReminders.Count > 0)
			{
				if (_reminderView is null)
				{
					// Pass the _allTasks reference so the reminder window can see
					// (and safely add to) the same collection displayed in the main
					// view, sharing the same TaskItem instances.
					_reminderView = new ReminderView(DueReminders, _settings,
						_allTasks, _setDoneWithFollowUps,
						_addFollowUp, _removeFollowUp);
					// Any close not made through the empty-list path counts as a user close and
					// starts the snooze.
					_closedByUser = true;
					_reminderView.Closed += (s, e) =>
					{
						_reminderView = null;
						if (_closedByUser)
						{
							// Polling stops entirely during the snooze, so new reminders also wait
							// until it ends.
							_timer.IsEnabled = false;
							// Without settings the snooze falls back to ten minutes.
							int delayMinutes = _settings?.SnoozeReminderWindowOnClose ?? 10;
							_delayShowReminder.SetDelay(TimeSpan.FromMinutes(delayMinutes));
							_delayShowReminder.Run();
						}
					};
					_reminderView.Show();
				}
				else if (!_reminderView.IsActive)
				{
					// Re-sorting is skipped while the user has the window focused, so rows do not
					// jump under the cursor.
					if (_isDirty == true)
					{
						// Refresh: The view reacts automatically to collection changes,
						// but we need to ensure the view stays sorted if properties change.
						// The CollectionViewSource.GetDefaultView is already used in the view,
						// so re-sorting here ensures the context is maintained.
						_isDirty = false;
						UpdateSorting();
					}
				}

				// This counter advances only on ticks that have reminders; at 100 such ticks
				// (about 500 seconds) the window's Topmost is toggled.
				ResetTopMost();
			}
		}

		/// <summary>
		/// Handles <see cref="TaskItem.PropertyChanged"/> events for tasks currently
		/// displayed in the reminder window. When the reminder date, the "moved
		/// reminder" flag, or the status changes and the task no longer has an active
		/// reminder, it is removed from the due list; otherwise the collection is
		/// flagged as dirty for re-sorting.
		/// </summary>
		/// <param name="sender">The <see cref="TaskItem"/> that changed.</param>
		/// <param name="e">The event data containing the changed property name.</param>
		private void TaskItem_PropertyChanged(object? sender, PropertyChangedEventArgs e)
		{
			if (e.PropertyName == nameof(TaskItem.ReminderDate) ||
				e.PropertyName == nameof(TaskItem.MovedReminder) ||
				e.PropertyName == nameof(TaskItem.Status))
			{
				if (sender is TaskItem task)
				{
					// A change to one of these three properties that still leaves a due reminder
					// falls through and only marks the list for re-sorting.
					if (!task.HasDueReminder && DueReminders.Contains(task))
					{
						task.PropertyChanged -= TaskItem_PropertyChanged;
						DueReminders.Remove(task);
						return;
					}
				}
			}
			// Any other property change may alter Priority or ReminderDate ordering, so the view
			// is re-sorted on the next inactive tick.
			_isDirty = true;
		}

		/// <summary>
		/// (Re-)applies the default sort descriptors (priority descending, reminder date ascending) to the collection view.
		/// </summary>
		private void UpdateSorting()
		{
			var viewSource = CollectionViewSource.GetDefaultView(DueReminders);
			viewSource.SortDescriptions.Clear();
			viewSource.SortDescriptions.Add(new SortDescription(nameof(TaskItem.Priority), ListSortDirection.Descending));
			viewSource.SortDescriptions.Add(new SortDescription(nameof(TaskItem.ReminderDate), ListSortDirection.Ascending));
		}

		/// <summary>
		/// Periodically toggles the reminder window's <see cref="System.Windows.Window.Topmost"/> property
		/// to ensure it stays above other windows even if another application grabs the topmost flag.
		/// </summary>
		private void ResetTopMost()
		{
			// When the count reaches the interval without a window, the else branch keeps
			// incrementing past it and the toggle never fires again.
			if (_topMostCount == TopMostResetInterval && _reminderView is not null)
			{
				_topMostCount = 0;
				_reminderView.Topmost = false;
				_reminderView.Topmost = true;
			}
			else
			{
				_topMostCount++;
			}
		}
	}
}
