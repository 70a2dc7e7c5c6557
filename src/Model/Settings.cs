/*
 * Holds the user's saved preferences in one object. Each value sits in a private field with a
 * default. Every public property except Id and MainViewWindowSettings reads its field directly and
 * writes it through SetProperty, which it inherits. LiteDB stores the object, with Id as the
 * document key. The two list properties replace a null they are given with an empty list, while
 * the window settings property may be null.
 */
using Aufgaben.Base;
using LiteDB;

namespace Aufgaben.Model;

public class Settings : ViewModelBase
{
    /// <summary>
    /// Each field initializer is the value a new Settings instance starts with. Fields without one
    /// start at their type's default, such as false for _showFinishedTasks and null for
    /// _ignoredUpdateVersion.
    /// </summary>
    private bool _defaultReminderOnDueDate = true;

    public bool DefaultReminderOnDueDate
    {
        get => _defaultReminderOnDueDate;
        set => SetProperty(ref _defaultReminderOnDueDate, value);
    }

    /// <summary>
    /// TimeSpan defaults are built with factory methods: 10 minutes here, and 8 hours for
    /// DefaultReminderTime below.
    /// </summary>
    private TimeSpan _defaultReminderSnoozeTime = TimeSpan.FromMinutes(10);

    public TimeSpan DefaultReminderSnoozeTime
    {
        get => _defaultReminderSnoozeTime;
        set => SetProperty(ref _defaultReminderSnoozeTime, value);
    }

    private TimeSpan _defaultReminderTime = TimeSpan.FromHours(8);

    public TimeSpan DefaultReminderTime
    {
        get => _defaultReminderTime;
        set => SetProperty(ref _defaultReminderTime, value);
    }

    private bool _deleteTasksOnFinish = true;

    public bool DeleteTasksOnFinish
    {
        get => _deleteTasksOnFinish;
        set => SetProperty(ref _deleteTasksOnFinish, value);
    }

    private bool _finishTaskOnLinkClick = true;

    public bool FinishTaskOnLinkClick
    {
        get => _finishTaskOnLinkClick;
        set => SetProperty(ref _finishTaskOnLinkClick, value);
    }

    [BsonId(true)]
    public int Id
    {
        get; set;
    }

    private bool _showFinishedTasks;

    /// <summary>
    /// Whether finished tasks are shown.
    /// </summary>
    public bool ShowFinishedTasks
    {
        get => _showFinishedTasks;
        set => SetProperty(ref _showFinishedTasks, value);
    }

    private int _snoozeReminderWindowOnClose = 10;

    public int SnoozeReminderWindowOnClose
    {
        get => _snoozeReminderWindowOnClose;
        set => SetProperty(ref _snoozeReminderWindowOnClose, value);
    }

    private int _overdueReminderHighlightThresholdMinutes = 60;

    public int OverdueReminderHighlightThresholdMinutes
    {
        get => _overdueReminderHighlightThresholdMinutes;
        set => SetProperty(ref _overdueReminderHighlightThresholdMinutes, value);
    }

    private int _updateCheckIntervalDays = 7;

    /// <summary>
    /// Days between automatic update checks.
    /// </summary>
    public int UpdateCheckIntervalDays
    {
        get => _updateCheckIntervalDays;
        set => SetProperty(ref _updateCheckIntervalDays, value);
    }

    /// <summary>
    /// DateTime.MinValue is the earliest date DateTime can represent, and it stays the value until
    /// a real check time is assigned.
    /// </summary>
    private DateTime _lastUpdateCheck = DateTime.MinValue;

    public DateTime LastUpdateCheck
    {
        get => _lastUpdateCheck;
        set => SetProperty(ref _lastUpdateCheck, value);
    }

    private string? _ignoredUpdateVersion;

    /// <summary>
    /// Version the user chose to ignore.
    /// </summary>
    public string? IgnoredUpdateVersion
    {
        get => _ignoredUpdateVersion;
        set => SetProperty(ref _ignoredUpdateVersion, value);
    }

    /// <summary>
    /// Unlike the other settings this is a plain auto-property, so assigning it does not go through
    /// SetProperty.
    /// </summary>
    public WindowSettings? MainViewWindowSettings { get; set; } = null;

    private bool _isFirstStart = true;

    public bool IsFirstStart
    {
        get => _isFirstStart;
        set => SetProperty(ref _isFirstStart, value);
    }

    private int _backupCount = 5;

    public int BackupCount
    {
        get => _backupCount;
        set => SetProperty(ref _backupCount, value);
    }

    private bool _reminderSoundEnabled = true;

    public bool ReminderSoundEnabled
    {
        get => _reminderSoundEnabled;
        set => SetProperty(ref _reminderSoundEnabled, value);
    }

    private bool _showExitConfirmation = true;

    public bool ShowExitConfirmation
    {
        get => _showExitConfirmation;
        set => SetProperty(ref _showExitConfirmation, value);
    }

    private bool _reminderBounceEnabled = true;

    public bool ReminderBounceEnabled
    {
        get => _reminderBounceEnabled;
        set => SetProperty(ref _reminderBounceEnabled, value);
    }

    private int _reminderBounceIntervalMinutes = 5;

    public int ReminderBounceIntervalMinutes
    {
        get => _reminderBounceIntervalMinutes;
        set => SetProperty(ref _reminderBounceIntervalMinutes, value);
    }

    private bool _reminderColorAnimationEnabled = true;

    public bool ReminderColorAnimationEnabled
    {
        get => _reminderColorAnimationEnabled;
        set => SetProperty(ref _reminderColorAnimationEnabled, value);
    }

    /// <summary>
    /// The enum fields for SortOrder, Grouping and QuickFilter have no initializer, so each starts
    /// at the member whose value is 0.
    /// </summary>
    private TaskSortOrder _sortOrder;

    public TaskSortOrder SortOrder
    {
        get => _sortOrder;
        set => SetProperty(ref _sortOrder, value);
    }

    private TaskGrouping _grouping;

    public TaskGrouping Grouping
    {
        get => _grouping;
        set => SetProperty(ref _grouping, value);
    }

    private QuickFilter _quickFilter;

    public QuickFilter QuickFilter
    {
        get => _quickFilter;
        set => SetProperty(ref _quickFilter, value);
    }

    private List<TagColor> _tagColors = new();

    public List<TagColor> TagColors
    {
        get => _tagColors;
        // Null is swapped for a new empty list before SetProperty runs, so code reading TagColors
        // after any assignment needs no null check.
        set => SetProperty(ref _tagColors, value ?? new List<TagColor>());
    }

    private List<CollapsedGroup> _collapsedGroups = new();

    public List<CollapsedGroup> CollapsedGroups
    {
        get => _collapsedGroups;
        // Same null guard as TagColors: assigning null stores an empty list instead.
        set => SetProperty(ref _collapsedGroups, value ?? new List<CollapsedGroup>());
    }
}
