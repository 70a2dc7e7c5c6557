/*
 * A WPF dialog that edits a RecurrencePattern in place, acting as its own data context. The caller
 * assigns RecurrencePattern before showing the dialog. On Loaded, the pattern's values are copied
 * into bindable properties, with defaults filled in where values are missing. Choosing a
 * recurrence type through SelectedRecurrenceType updates the unit label and which detail sections
 * are visible. Save writes the fields that matter for the chosen type back to the same object and
 * closes with DialogResult true. Cancel closes with false and leaves the pattern untouched.
 */
using Aufgaben.Base;
using Aufgaben.Model;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace Aufgaben.View
{
    /// <summary>
    /// Interaktionslogik für EditRecurrencePatternView.xaml
    /// </summary>
    public partial class EditRecurrencePatternView : ViewModelWindowBase
    {
        private int _dayOfMonth;
        private int _interval;
        private bool _isSpecialMonthly;
        private List<RecurrenceType> _recurrenceTypes;
        private string _recurrenceUnit;
        private RecurrenceType _selectedRecurrenceType;
        private WeekDayPositionInMonth _selectedWeekdayPosition;
        private MonthlyWeekdaySelection _selectedWeekdayInMonth;

        public EditRecurrencePatternView()
        {
            InitializeComponent();
            RecurrenceTypes = Enum.GetValues<RecurrenceType>().ToList();
            WeekdayPositions = Enum.GetValues<WeekDayPositionInMonth>().ToList();
            WeekdaysForMonth = Enum.GetValues<MonthlyWeekdaySelection>().ToList();
            SelectedWeekdays = new SelectedWeekdays();
            // Matches what SetSelectedRecurrenceType gives for the default type None.
            WeekdaysVisibility = Visibility.Collapsed;
            MonthDetailsVisibility = Visibility.Collapsed;
            // Set last: the lists and SelectedWeekdays raise no change notification.
            DataContext = this;
            Loaded += EditRecurrenceView_Loaded;
        }

        public int DayOfMonth
        {
            get => _dayOfMonth;
            set => SetProperty(ref _dayOfMonth, value);
        }

        public int Interval
        {
            get => _interval;
            set => SetProperty(ref _interval, value);
        }

        /// <summary>
        /// The monthly mode is held only in _isSpecialMonthly. IsDayOfMonthMode is its inverse, so
        /// it needs its own change notification, which lets two radio buttons bind to opposite
        /// sides of one flag.
        /// </summary>
        public bool IsSpecialMonthly
        {
            get => _isSpecialMonthly;
            set
            {
                if (SetProperty(ref _isSpecialMonthly, value))
                {
                    OnPropertyChanged(nameof(IsDayOfMonthMode));
                }
            }
        }

        public bool IsDayOfMonthMode
        {
            get => !_isSpecialMonthly;
            set => IsSpecialMonthly = !value;
        }

        public WeekDayPositionInMonth SelectedWeekdayPosition
        {
            get => _selectedWeekdayPosition;
            set => SetProperty(ref _selectedWeekdayPosition, value);
        }

        public MonthlyWeekdaySelection SelectedWeekdayInMonth
        {
            get => _selectedWeekdayInMonth;
            set => SetProperty(ref _selectedWeekdayInMonth, value);
        }
        public List<WeekDayPositionInMonth> WeekdayPositions { get; }
        public List<MonthlyWeekdaySelection> WeekdaysForMonth { get; }

        /// <summary>
        /// The visibility properties raise no notification of their own. SetSelectedRecurrenceType
        /// announces them after setting all three.
        /// </summary>
        public Visibility MonthDetailsVisibility { get; set; }
        public Visibility RecurrenceDetailsVisibility { get; set; }
        public RecurrencePattern? RecurrencePattern { get; set; }
        public List<RecurrenceType> RecurrenceTypes { get => _recurrenceTypes; set => SetProperty(ref _recurrenceTypes, value); }
        public string RecurrenceUnit { get => _recurrenceUnit; set => SetProperty(ref _recurrenceUnit, value); }
        public RecurrenceType SelectedRecurrenceType { get => _selectedRecurrenceType; set => SetSelectedRecurrenceType(value); }
        public SelectedWeekdays? SelectedWeekdays { get; set; }
        public Visibility WeekdaysVisibility { get; set; }

        private void BtnCancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        private void BtnSave_Click(object sender, RoutedEventArgs e)
        {
            SaveRecurrencePattern();
            DialogResult = true;
        }



        /// <summary>
        /// Throws if RecurrencePattern was not assigned before the window loaded.
        /// </summary>
        private void EditRecurrenceView_Loaded(object sender, RoutedEventArgs e)
        {
            if (RecurrencePattern == null)
            {
                throw new System.NullReferenceException("RecurrencePattern cannot be null.");
            }
            // The type is set before Interval and DayOfMonth. That way, the Daily branch of
            // SetSelectedRecurrenceType, which forces Interval to 1, is overwritten by the loaded
            // values rather than the reverse.
            SelectedRecurrenceType = RecurrencePattern.Type;
            // A stored interval of 0 or below shows as 1.
            Interval = RecurrencePattern.Interval > 0 ? RecurrencePattern.Interval : 1;


            // This is computed here as well because the type setter only updates the unit when the
            // value changes. For a pattern whose type equals the current default, the unit would
            // otherwise stay unset.
            RecurrenceUnit = SelectedRecurrenceType switch
            {
                RecurrenceType.Daily => "Tage",
                RecurrenceType.Weekly => "Wochen",
                RecurrenceType.Monthly => "Monate",
                _ => ""
            };

            SelectedWeekdays.Reset();
            SelectedWeekdays.SelectWeekdays(RecurrencePattern.Weekdays);
            // A pattern with no weekdays preselects the start date's weekday. For example, a start
            // on a Wednesday checks Wednesday.
            if (!SelectedWeekdays.IsAnySelected)
            {
                SelectedWeekdays.SelectWeekday(RecurrencePattern.StartDate.DayOfWeek);
            }

            // A DayOfMonth of 0 is read as unset and falls back to the start date's day. For
            // example, a start on the 15th gives 15.
            DayOfMonth = RecurrencePattern.DayOfMonth != 0
                ? RecurrencePattern.DayOfMonth
                : RecurrencePattern.StartDate.Day;

            IsSpecialMonthly = RecurrencePattern.SpecialMonthlyPattern;

            var pos = RecurrencePattern.WeekDayPositionInMonth;

            // A stored value that is not a named enum member, such as a cast integer, shows as
            // First.
            SelectedWeekdayPosition = Enum.IsDefined(pos) ? pos : WeekDayPositionInMonth.First;

            SelectedWeekdayInMonth = RecurrencePattern.WeekdaysInMonth;
        }


        private void SaveRecurrencePattern()
        {
            if (RecurrencePattern == null)
            {
                throw new System.NullReferenceException("RecurrencePattern cannot be null.");
            }

            RecurrencePattern.Type = SelectedRecurrenceType;

            RecurrencePattern.Interval = Interval;


            // Weekdays are cleared for every type, so only a Weekly pattern keeps any after
            // saving.
            RecurrencePattern.Weekdays.Clear();

            if (SelectedRecurrenceType == RecurrenceType.Weekly)
            {
                RecurrencePattern.Weekdays.AddRange(SelectedWeekdays.GetSelectedDays());
            }
            else if (SelectedRecurrenceType == RecurrenceType.Monthly)
            {
                // Only the fields of the chosen monthly mode are written. The other mode's stored
                // values remain on the pattern unchanged.
                RecurrencePattern.SpecialMonthlyPattern = IsSpecialMonthly;

                if (IsSpecialMonthly)
                {
                    RecurrencePattern.WeekDayPositionInMonth = SelectedWeekdayPosition;
                    RecurrencePattern.WeekdaysInMonth = SelectedWeekdayInMonth;
                }
                else
                {
                    RecurrencePattern.DayOfMonth = DayOfMonth;
                }
            }
        }

        private void SetRecurrenceUnit()
        {
            RecurrenceUnit = SelectedRecurrenceType switch
            {
                RecurrenceType.Daily => "Tage",
                RecurrenceType.Weekly => "Wochen",
                RecurrenceType.Monthly => "Monate",
                _ => ""
            };
        }

        private void SetSelectedRecurrenceType(RecurrenceType recurrenceType)
        {
            // The rest runs only when SetProperty reports an actual change. Reselecting the
            // current type leaves the visibilities and the Daily reset alone.
            if (SetProperty(ref _selectedRecurrenceType, recurrenceType, nameof(SelectedRecurrenceType)))
            {
                SetRecurrenceUnit();
                WeekdaysVisibility = recurrenceType == RecurrenceType.Weekly
                    ? Visibility.Visible
                    : Visibility.Collapsed;

                // Daily has no detail section, while every other type, including None, shows the
                // shared recurrence details.
                RecurrenceDetailsVisibility = recurrenceType == RecurrenceType.Daily
                    ? Visibility.Collapsed
                    : Visibility.Visible;

                MonthDetailsVisibility = recurrenceType == RecurrenceType.Monthly
                    ? Visibility.Visible
                    : Visibility.Collapsed;
                OnPropertyChanged(nameof(WeekdaysVisibility));
                OnPropertyChanged(nameof(RecurrenceDetailsVisibility));
                OnPropertyChanged(nameof(MonthDetailsVisibility));

                // Switching to Daily resets Interval to 1 and DayOfMonth to the start date's day.
                // It is skipped while RecurrencePattern is unset, since there is no start date to
                // read.
                if (SelectedRecurrenceType == RecurrenceType.Daily && RecurrencePattern != null)
                {
                    Interval = 1;
                    DayOfMonth = RecurrencePattern.StartDate.Day;
                }
            }
        }
    }
}
