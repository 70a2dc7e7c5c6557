/*
 * Holds one task, stores it with LiteDB, and sends change notices to the UI through ViewModelBase.
 * Tags, links and steps are stored as plain lists that LiteDB writes. Observable collections built
 * lazily from those lists serve the UI, and the add, remove and move methods edit both together.
 * Setters keep related values in line: moving the due or start date shifts the other date and the
 * reminder by the same span. Status changes stamp or clear the finish time, and completing steps
 * advances the status. Derived display properties are raised by hand whenever the field they read
 * changes.
 */
using Aufgaben.Base;
using Aufgaben.Converters;
using LiteDB;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text;

namespace Aufgaben.Model
{
	public class TaskItem : ViewModelBase
	{
		private DateTimeOffset _createdDate;
		private DateTime? _finishedAtDate;
		private int _priority;
		private DateTime? _dueDate;
		private Guid? _followUpTaskId;
		private FollowUpOffsetUnit _followUpOffsetUnit;
		private bool _isPendingFollowUp;
		private bool _isFollowUpTask;
		private DateTime? _startDate;
		private int _estimatedMinutes;
		private bool _isShiftingRelatedDate;
		private ObservableCollection<Link>? _links;
		private DateTime? _movedReminder;
		private string _notes = string.Empty;
		private bool _deleteTaskOnFinish;
		private RecurrencePattern _recurrencePattern = new RecurrencePattern();
		private DateTime? _reminderDate;
		private bool _reminderShown;
		private AufgabenStatus _status;
		private ObservableCollection<TaskStep>? _steps;
		private bool _areStepsExpanded;
		private string _title = "";
		private ObservableCollection<string>? _tags;

		/// <summary>
		/// Stored under the name Tags, while the observable Tags collection is not stored. Every
		/// tag edit has to reach this list to be saved.
		/// </summary>
		[Browsable(false)] [BsonField("Tags")] public List<string> TagsStorage { get; set; } = new List<string>();

		/// <summary>
		/// Stored link list behind Links, which wraps it lazily. Edits must go through the add,
		/// remove and move methods, which update both.
		/// </summary>
		[Browsable(false)] [BsonField("Links")] public List<Link> LinksStorage { get; set; } = new List<Link>();

		/// <summary>
		/// Stored step list behind Steps, paired in the same way as links.
		/// </summary>
		[Browsable(false)] [BsonField("Steps")] public List<TaskStep> StepsStorage { get; set; } = new List<TaskStep>();

		public TaskItem()
		{
			// Assigning through the setter, not only the field initializer, lets the setter hook
			// the pattern's change events. Edits to the pattern are then reported as a change of
			// RecurrencePattern.
			RecurrencePattern = new RecurrencePattern();
		}

		public DateTimeOffset CreatedDate { get => _createdDate; set => SetProperty(ref _createdDate, value); }

		public DateTime? FinishedAtDate
		{
			get => _finishedAtDate;
			set
			{
				SetProperty(ref _finishedAtDate, value);
				OnPropertyChanged(nameof(HasFinishedAtDate));
				OnPropertyChanged(nameof(FinishedAtTooltip));
			}
		}

		[BsonIgnore] public bool HasFinishedAtDate => _finishedAtDate.HasValue;

		[BsonIgnore]
		public string? FinishedAtTooltip =>
			_finishedAtDate.HasValue ? $"Erledigt am {_finishedAtDate.Value:dd.MM.yyyy HH:mm}" : null;

		public bool DeleteTaskOnFinish { get => _deleteTaskOnFinish; set => SetProperty(ref _deleteTaskOnFinish, value); }

		public bool FollowUpHasDueDate
		{
			get => _followUpHasDueDate;
			set => SetProperty(ref _followUpHasDueDate, value);
		}

		public Guid? FollowUpTaskId
		{
			get => _followUpTaskId;
			set
			{
				SetProperty(ref _followUpTaskId, value);
				OnPropertyChanged(nameof(HasFollowUp));
			}
		}

		public bool HasFollowUp => FollowUpTaskId.HasValue;
		public int FollowUpOffsetValue { get => _followUpOffsetValue; set => SetProperty(ref _followUpOffsetValue, value); }

		public FollowUpOffsetUnit FollowUpOffsetUnit
		{
			get => _followUpOffsetUnit;
			set => SetProperty(ref _followUpOffsetUnit, value);
		}

		public bool IsPendingFollowUp { get => _isPendingFollowUp; set => SetProperty(ref _isPendingFollowUp, value); }

		public bool IsFollowUpTask { get => _isFollowUpTask; set => SetProperty(ref _isFollowUpTask, value); }

		public DateTime? DueDate
		{
			get => _dueDate;
			set
			{
				// The reminder keeps its distance to the due date. With due on day 10 and reminder
				// on day 9 at 09:00, moving due to day 12 puts the reminder on day 11 at 09:00.
				// This runs before _dueDate is overwritten, so the old due date is still there for
				// the difference.
				if (value.HasValue && ReminderDate.HasValue && _dueDate.HasValue)
					ReminderDate = value.Value.Add(ReminderDate.Value - _dueDate.Value);

				// The start date shifts by the same span; for example, start day 8, due day 10 and
				// new due day 12 give a two-day shift and start day 10. The flag keeps StartDate's
				// setter from shifting the due date back, which would otherwise bounce between the
				// two setters.
				if (value.HasValue && _dueDate.HasValue && _startDate.HasValue && !_isShiftingRelatedDate)
				{
					var shift = value.Value - _dueDate.Value;
					_isShiftingRelatedDate = true;
					try
					{
						StartDate = _startDate.Value.Add(shift);
					}
					finally
					{
						// Cleared in finally so later edits still shift even if the nested setter
						// throws.
						_isShiftingRelatedDate = false;
					}
				}

				// Remove recurrence when the due date is removed
				if (!value.HasValue && RecurrencePattern.Type != RecurrenceType.None)
				{
					RecurrencePattern.Type = RecurrenceType.None;
					NotifyRecurrenceChanged();
				}

				// Stored last, after the related dates are shifted. IsOverdue and StartDateTooltip
				// read this field and are raised by hand.
				SetProperty(ref _dueDate, value);
				OnPropertyChanged(nameof(IsOverdue));
				OnPropertyChanged(nameof(StartDateTooltip));
			}
		}

		public DateTime? StartDate
		{
			get => _startDate;
			set
			{
				// Mirror of the due-date shift. Moving the start moves the due date by the same
				// span, and through the due-date setter the reminder too, while the flag keeps
				// that setter from moving the start back.
				if (value.HasValue && _startDate.HasValue && _dueDate.HasValue && !_isShiftingRelatedDate)
				{
					var shift = value.Value - _startDate.Value;
					_isShiftingRelatedDate = true;
					try
					{
						DueDate = _dueDate.Value.Add(shift);
					}
					finally
					{
						_isShiftingRelatedDate = false;
					}
				}

				SetProperty(ref _startDate, value);
				OnPropertyChanged(nameof(HasStartDate));
				OnPropertyChanged(nameof(HasNotStarted));
				OnPropertyChanged(nameof(StartDateTooltip));
			}
		}

		[BsonIgnore] public bool HasStartDate => _startDate.HasValue;

		/// <summary>
		/// True only when the start day lies after today, so a start later today counts as started.
		/// </summary>
		[BsonIgnore] public bool HasNotStarted => _startDate.HasValue && _startDate.Value.Date > DateTime.Today;

		[BsonIgnore]
		public string? StartDateTooltip
		{
			get
			{
				if (!_startDate.HasValue)
					return null;
				string tooltip = $"Start: {_startDate.Value:ddd., dd.MM.yyyy}";
				if (_dueDate.HasValue)
				{
					// Only calendar dates count, so times of day are ignored. Start on day 3 at
					// 18:00 and due on day 5 at 08:00 give "2 Tage".
					int diff = (_dueDate.Value.Date - _startDate.Value.Date).Days;
					tooltip += diff == 1 ? " (1 Tag bis zur Fälligkeit)" : $" ({diff} Tage bis zur Fälligkeit)";
				}

				return tooltip;
			}
		}

		public int EstimatedMinutes
		{
			get => _estimatedMinutes;
			set
			{
				// Negative input is stored as 0. The hour and minute parts and the display strings
				// are all computed from this one field.
				SetProperty(ref _estimatedMinutes, value < 0 ? 0 : value);
				OnPropertyChanged(nameof(HasEstimatedTime));
				OnPropertyChanged(nameof(EstimatedHoursPart));
				OnPropertyChanged(nameof(EstimatedMinutesPart));
				OnPropertyChanged(nameof(EstimatedTimeDisplay));
				OnPropertyChanged(nameof(EstimatedTimeTooltip));
			}
		}

		[BsonIgnore]
		public int EstimatedHoursPart
		{
			get => _estimatedMinutes / 60;
			// Each part setter keeps the other part: with 135 minutes (2 h 15 min), setting hours
			// to 3 gives 3*60+15 = 195.
			set => EstimatedMinutes = (value < 0 ? 0 : value) * 60 + EstimatedMinutesPart;
		}

		[BsonIgnore]
		public int EstimatedMinutesPart
		{
			get => _estimatedMinutes % 60;
			// Minutes above 59 are not rejected: setting 75 with 2 hours stores 195, read back as
			// 3 h 15 min.
			set => EstimatedMinutes = EstimatedHoursPart * 60 + (value < 0 ? 0 : value);
		}

		[BsonIgnore] public bool HasEstimatedTime => _estimatedMinutes > 0;

		[BsonIgnore]
		public string EstimatedTimeDisplay
		{
			get
			{
				if (_estimatedMinutes <= 0)
					return string.Empty;
				int hours = _estimatedMinutes / 60;
				int minutes = _estimatedMinutes % 60;
				// 135 minutes gives "2 Std. 15 Min.", 120 gives "2 Std." and 45 gives "45 Min.".
				return hours > 0 && minutes > 0 ? $"{hours} Std. {minutes} Min."
					: hours > 0 ? $"{hours} Std."
						: $"{minutes} Min.";
			}
		}

		[BsonIgnore]
		public string? EstimatedTimeTooltip =>
			_estimatedMinutes > 0 ? $"Geschätzter Zeitaufwand: {EstimatedTimeDisplay}" : null;

		/// <summary>
		/// Due when the task is open and not a pending follow-up, and either the first reminder has
		/// passed unshown, or it was shown and a moved reminder has passed. A null ReminderDate
		/// compares false, so a task without a reminder counts only once it is moved.
		/// </summary>
		public bool HasDueReminder => IsOpen &&
							!IsPendingFollowUp &&
							((!ReminderShown && ReminderDate < DateTime.Now) ||
							 (ReminderShown && MovedReminder is not null && MovedReminder < DateTime.Now));

		/// <summary>
		/// The moved time wins over the original reminder while it is set.
		/// </summary>
		public DateTime? EffectiveReminderDate => MovedReminder ?? ReminderDate;

		/// <summary>
		/// A null due date gives false. A due date at any time today is not overdue, because it is
		/// compared with today's midnight.
		/// </summary>
		public bool IsOverdue => DueDate < DateTime.Today;
		[BsonIgnore] public int PriorityGroupRank => PriorityGroupingConverter.GetGroupRank(Priority);
		[BsonIgnore] public int DueDateGroupRank => DueDateGroupingConverter.GetGroupRank(DueDate);
		/// <summary>
		/// Needs at least one link, so a task without links never counts as all opened.
		/// </summary>
		public bool AllLinksOpened => Links.Count > 0 && Links.All(l => l.IsOpened);

		[BsonIgnore] public bool HasOpenSteps => Steps != null && Steps.Any(s => s != null && !s.Completed);

		public bool HasLinks => Links?.Count > 0;

		public bool HasTags => Tags.Count > 0;

		public string TagsDisplay => string.Join(", ", Tags);

		/// <summary>
		/// Built on first access as a copy of TagsStorage. Later changes to either list are not
		/// mirrored, so AddTag and RemoveTag edit both.
		/// </summary>
		[BsonIgnore] public ObservableCollection<string> Tags => _tags ?? (_tags = new ObservableCollection<string>(TagsStorage));

		public bool HasNotes => !string.IsNullOrEmpty(Notes);

		public bool HasSteps => Steps?.Count > 0;

		[BsonIgnore]
		public bool AreStepsExpanded
		{
			get => _areStepsExpanded;
			set => SetProperty(ref _areStepsExpanded, value);
		}

		[BsonIgnore]
		public string? StepsProgress
		{
			get
			{
				// Empty text when there are no steps; otherwise completed over total, e.g. 2 of 5
				// done gives "2/5".
				if (Steps == null || Steps.Count == 0)
					return string.Empty;
				int completedCount = Steps.Count(s => s != null && s.Completed);
				return $"{completedCount}/{Steps.Count}";
			}
		}

		public bool IsDone
		{
			get => Status == AufgabenStatus.Fertig;
			set
			{
				// Setting true completes only from Neu, Aktiv or Pausiert. Setting false always
				// reopens the task as Neu, also from Abgebrochen.
				if (value)
					CompleteTask();
				else
					Status = AufgabenStatus.Neu;

				// Raised here as well because the Status setter raises these only when the task
				// crosses between open and closed.
				OnPropertyChanged(nameof(IsDone));
				OnPropertyChanged(nameof(IsOpen));
			}
		}

		public bool IsOpen => Status != AufgabenStatus.Fertig && Status != AufgabenStatus.Abgebrochen;

		[BsonIgnore]
		public ObservableCollection<Link> Links
		{
			get
			{
				// Wraps LinksStorage on first access and subscribes each link, so IsOpened changes
				// update AllLinksOpened.
				if (_links == null)
				{
					_links = new ObservableCollection<Link>(LinksStorage);
					foreach (var link in _links)
						link.PropertyChanged += OnLinkPropertyChanged;
				}

				return _links;
			}
			set
			{
				// Old links are unsubscribed so replaced items no longer raise notices on this
				// task. The storage list is then replaced by a copy of the new collection.
				if (_links != null)
				{
					foreach (var link in _links)
						link.PropertyChanged -= OnLinkPropertyChanged;
				}

				_links = value;
				LinksStorage = value.ToList();

				foreach (var link in _links)
					link.PropertyChanged += OnLinkPropertyChanged;
			}
		}

		public DateTime? MovedReminder
		{
			get => _movedReminder;
			set
			{
				SetProperty(ref _movedReminder, value);
				OnPropertyChanged(nameof(HasMovedReminder));
			}
		}

		public bool HasMovedReminder => MovedReminder.HasValue;

		public string Notes
		{
			get => _notes;
			set => SetProperty(ref _notes, value);
		}

		public int Priority
		{
			get => _priority;
			set => SetProperty(ref _priority, value);
		}

		public RecurrencePattern RecurrencePattern
		{
			get => _recurrencePattern;
			set
			{
				// Each pattern set here, also a loaded or cloned one, reports its edits as a change of the task.
				if (SetProperty(ref _recurrencePattern, value) && value != null)
					value.PropertyChanged += (_, _) => OnPropertyChanged(nameof(RecurrencePattern));
			}
		}

		public DateTime? ReminderDate
		{
			get => _reminderDate;
			set
			{
				SetProperty(ref _reminderDate, value);
				// Falls neues Erinnerungsdatum nach verschobenem Erinnerungsdatum, wird Verschieben entfernt
				if (MovedReminder != null && value > MovedReminder)
				{
					// Clearing ReminderShown lets HasDueReminder fire again for the new date. A
					// null new reminder compares false and keeps the move.
					MovedReminder = null;
					ReminderShown = false;
				}
			}
		}

		public string ReminderMovedInfo => MovedReminder != null ? $"Verschoben auf {MovedReminder:dd.MM. HH:mm}" : "";

		public bool ReminderShown
		{
			get => _reminderShown;
			set => SetProperty(ref _reminderShown, value);
		}

		public AufgabenStatus Status
		{
			get => _status;
			set
			{
				// The open or closed state is taken before the write so the two can be compared
				// afterwards.
				bool wasDone = _status == AufgabenStatus.Fertig || _status == AufgabenStatus.Abgebrochen;
				bool isDone = value == AufgabenStatus.Fertig || value == AufgabenStatus.Abgebrochen;
				SetProperty(ref _status, value);
				// The first switch to Fertig stamps the finish time and keeps an existing one. Any
				// other status, including Abgebrochen, clears it.
				if (value == AufgabenStatus.Fertig)
				{
					if (!_finishedAtDate.HasValue)
						FinishedAtDate = DateTime.Now;
				}
				else
					FinishedAtDate = null;

				// IsDone and IsOpen change only across the open/closed line. Neu to Aktiv raises
				// nothing; Aktiv to Abgebrochen raises both.
				if (wasDone != isDone)
				{
					OnPropertyChanged(nameof(IsDone));
					OnPropertyChanged(nameof(IsOpen));
				}
			}
		}


		[BsonIgnore]
		public ObservableCollection<TaskStep> Steps
		{
			get
			{
				// Same lazy wrapping as Links, with each step subscribed so completing steps can
				// advance the task.
				if (_steps == null)
				{
					_steps = new ObservableCollection<TaskStep>(StepsStorage);
					foreach (var step in _steps)
						step.PropertyChanged += OnStepPropertyChanged;
				}

				return _steps;
			}
			set
			{
				if (_steps != null)
				{
					foreach (var step in _steps)
						step.PropertyChanged -= OnStepPropertyChanged;
				}

				_steps = value;
				StepsStorage = value.ToList();

				foreach (var step in _steps)
					step.PropertyChanged += OnStepPropertyChanged;
			}
		}

		[BsonId] public Guid TaskId { get; set; }

		public string Title
		{
			get => _title;
			set => SetProperty(ref _title, value);
		}

		public void AddTag(string tag)
		{
			// The tag is trimmed first. Blank tags and case-insensitive duplicates are ignored, so
			// "Work" is not added when "work" exists.
			tag = tag.Trim();
			if (string.IsNullOrWhiteSpace(tag))
				return;
			if (Tags.Contains(tag, StringComparer.OrdinalIgnoreCase))
				return;

			TagsStorage.Add(tag);
			Tags.Add(tag);
			NotifyTagsChanged();
		}

		public void RemoveTag(string tag)
		{
			// Removal matches the exact text, unlike the case-insensitive check in AddTag.
			Tags.Remove(tag);
			TagsStorage.Remove(tag);
			NotifyTagsChanged();
		}

		/// <summary>Rebuilds the Tags collection from TagsStorage.</summary>
		public void RefreshTags()
		{
			// Tags is a separate collection, so clearing it leaves TagsStorage intact for
			// refilling.
			var snapshot = TagsStorage.ToList();
			Tags.Clear();
			foreach (var tag in snapshot)
				Tags.Add(tag);
			NotifyTagsChanged();
		}

		public void NotifyTagsChanged()
		{
			OnPropertyChanged(nameof(HasTags));
			OnPropertyChanged(nameof(Tags));
			OnPropertyChanged(nameof(TagsDisplay));
		}

		public void AddLink(Link link)
		{
			// Forces the lazy collection to exist before the storage list grows. Otherwise the
			// getter would build it from storage already holding the new link, and the Add below
			// would list it twice.
			_ = Links;
			LinksStorage.Add(link);
			Links.Add(link);
			// Subscribed here because the getter only subscribes the links present when it first
			// builds the collection.
			link.PropertyChanged += OnLinkPropertyChanged;
			NotifyLinkChanged();
		}

		public void AddStep(TaskStep step)
		{
			// Same order as in AddLink, so the new step is not listed twice in Steps.
			_ = Steps;
			StepsStorage.Add(step);
			Steps.Add(step);
			step.PropertyChanged += OnStepPropertyChanged;
			NotifyStepsChanged();
		}

		/// <summary>
		/// The copy becomes a new open task: new id, status Neu with no finish time, reminder not
		/// shown and no follow-up id. Links and steps are cloned and the tag list copied, so edits
		/// to the copy leave this task alone. On the fresh item the previous dates are null, so the
		/// due and start setters shift nothing.
		/// </summary>
		public TaskItem Clone() => new TaskItem
		{
			ReminderDate = ReminderDate,
			ReminderShown = false,
			CreatedDate = CreatedDate,
			DeleteTaskOnFinish = DeleteTaskOnFinish,
			DueDate = DueDate,
			StartDate = StartDate,
			EstimatedMinutes = EstimatedMinutes,
			LinksStorage = new List<Link>(LinksStorage.Select(link => link.Clone())),
			StepsStorage = new List<TaskStep>(StepsStorage.Select(step => step.Clone())),
			Notes = Notes,
			RecurrencePattern = RecurrencePattern.Clone(),
			// MovedReminder nicht kopieren
			Status = AufgabenStatus.Neu,
			TaskId = Guid.NewGuid(),
			Title = Title,
			Priority = Priority,
			IsPendingFollowUp = IsPendingFollowUp,
			IsFollowUpTask = IsFollowUpTask,
			FollowUpOffsetValue = FollowUpOffsetValue,
			FollowUpOffsetUnit = FollowUpOffsetUnit,
			FollowUpHasDueDate = FollowUpHasDueDate,
			TagsStorage = new List<string>(TagsStorage)
		};

		public void CompleteTask()
		{
			// Fertig or Abgebrochen tasks are left unchanged.
			if (Status == AufgabenStatus.Neu || Status == AufgabenStatus.Aktiv || Status == AufgabenStatus.Pausiert)
				Status = AufgabenStatus.Fertig;
		}

		/// <summary>
		/// Reads the storage lists, not the UI collections. Null dates print as empty text.
		/// </summary>
		public string ExportToText()
		{
			var sb = new StringBuilder();
			sb.AppendLine($"Title: {Title}");
			sb.AppendLine($"Status: {Status}");
			sb.AppendLine($"Start Date: {StartDate}");
			sb.AppendLine($"Due Date: {DueDate}");
			sb.AppendLine($"Reminder Date: {ReminderDate}");
			sb.AppendLine($"Recurrence: {RecurrencePattern?.ToString() ?? "None"}");
			sb.AppendLine($"Created Date: {CreatedDate}");
			sb.AppendLine($"Priority: {Priority}");
			sb.AppendLine($"Notes: {Notes}");
			if (HasEstimatedTime)
				sb.AppendLine($"Estimated Effort: {EstimatedTimeDisplay}");
			if (TagsStorage.Count > 0)
				sb.AppendLine($"Tags: {string.Join(", ", TagsStorage)}");
			if (LinksStorage.Count > 0)
			{
				sb.AppendLine("Links:");
				foreach (var link in LinksStorage)
					sb.AppendLine($"- {link.DisplayName}: {link.LinkTarget}");
			}

			return sb.ToString();
		}

		/// <summary>
		/// Marks the first reminder as shown and schedules the next one relative to now, e.g. 15
		/// minutes at 10:00 gives 10:15. HasDueReminder turns true again after that time.
		/// </summary>
		public void MoveReminder(TimeSpan value)
		{
			ReminderShown = true;
			MovedReminder = DateTime.Now.Add(value);
		}

		public void NotifyLinkChanged()
		{
			OnPropertyChanged(nameof(HasLinks));
			OnPropertyChanged(nameof(Links));
			OnPropertyChanged(nameof(AllLinksOpened));
		}

		private void OnLinkPropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			// Only IsOpened matters; other link edits raise nothing on the task.
			if (e.PropertyName == nameof(Link.IsOpened))
				OnPropertyChanged(nameof(AllLinksOpened));
		}

		public void NotifyRecurrenceChanged()
		{
			OnPropertyChanged(nameof(RecurrencePattern));
		}

		public void NotifyStepsChanged()
		{
			OnPropertyChanged(nameof(HasSteps));
			OnPropertyChanged(nameof(Steps));
			OnPropertyChanged(nameof(StepsProgress));
		}

		private void OnStepPropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			if (e.PropertyName == nameof(TaskStep.Completed))
			{
				var step = sender as TaskStep;
				// Completing a step starts a new task (Neu to Aktiv), and completing the last open
				// step finishes it. Unchecking a step changes no status.
				if (step != null && step.Completed)
				{
					if (Status == AufgabenStatus.Neu)
						Status = AufgabenStatus.Aktiv;
					var allCompleted = Steps.All(s => s.Completed);
					if (allCompleted)
						CompleteTask();
				}

				// Progress is raised for both checking and unchecking.
				OnPropertyChanged(nameof(StepsProgress));
			}
		}

		public void RemoveLink(Link linkItem)
		{
			// Unsubscribed first so the removed link no longer raises notices on this task.
			linkItem.PropertyChanged -= OnLinkPropertyChanged;
			Links.Remove(linkItem);
			LinksStorage.Remove(linkItem);
			NotifyLinkChanged();
		}

		public void RemoveStep(TaskStep step)
		{
			step.PropertyChanged -= OnStepPropertyChanged;
			Steps.Remove(step);
			StepsStorage.Remove(step);
			NotifyStepsChanged();
		}

		public void MoveStep(int oldIndex, int newIndex)
		{
			_ = Steps;
			// Both indexes are checked against the UI collection, and the same move is applied to
			// the storage list, so both keep one order. Example: [A, B, C] moved from 0 to 2 gives
			// [B, C, A] in both.
			if (oldIndex < 0 || oldIndex >= Steps.Count)
				return;
			if (newIndex < 0 || newIndex >= Steps.Count)
				return;
			if (oldIndex == newIndex)
				return;

			var step = StepsStorage[oldIndex];
			StepsStorage.RemoveAt(oldIndex);
			StepsStorage.Insert(newIndex, step);

			Steps.Move(oldIndex, newIndex);
			NotifyStepsChanged();
		}

		public void MoveLink(int oldIndex, int newIndex)
		{
			// Same index checks and paired move as MoveStep.
			_ = Links;

			if (oldIndex < 0 || oldIndex >= Links.Count)
				return;
			if (newIndex < 0 || newIndex >= Links.Count)
				return;
			if (oldIndex == newIndex)
				return;

			var link = LinksStorage[oldIndex];
			LinksStorage.RemoveAt(oldIndex);
			LinksStorage.Insert(newIndex, link);

			Links.Move(oldIndex, newIndex);
			NotifyLinkChanged();
		}

		public void ResetSteps()
		{
			// CompletedAt is cleared by hand because the step sets it only when Completed becomes
			// true. The task status is not changed back.
			foreach (var step in Steps)
			{
				step.Completed = false;
				step.CompletedAt = null;
			}
		}

		public override string ToString() =>
			$"{Title} ({Status}) Due: {DueDate} Reminder: {ReminderDate} MovedReminder: {MovedReminder} HasLinks: {HasLinks} ";

		/// <summary>
		/// Defaults for a new task's follow-up: one offset unit, with a due date.
		/// </summary>
		private bool _followUpHasDueDate = true;
		private int _followUpOffsetValue = 1;
	}
} // Ende namespace Aufgaben.Model
