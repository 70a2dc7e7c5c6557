/*
 * Date-and-time input that splits a nullable DateTime dependency property into a day part and a
 * time-of-day part for separate editors, and recombines them when either part changes. An outside
 * change to Date comes in through OnDateChanged, which fills both parts. Edits to DatePart or
 * TimePart go out through BuildDate, which writes Date back.
 */
using Aufgaben.Base;
using System.Windows;
using System.Windows.Controls;

namespace Aufgaben.View
{
    /// <summary>
    /// Interaktionslogik für DateTimePicker.xaml
    /// </summary>
    public partial class DateTimePicker : PsUserControl
    {
        public static readonly DependencyProperty DateProperty =
            DependencyProperty.Register(
                nameof(Date),
                typeof(DateTime?),
                typeof(DateTimePicker),
                new PropertyMetadata(default(DateTime), OnDateChanged));

        public DateTimePicker()
        {
            InitializeComponent();
        }

        public DateTime? Date
        {
            get => (DateTime?)GetValue(DateProperty);
            set => SetValue(DateProperty, value);
        }

        /// <summary>
        /// True only while OnDateChanged copies Date into the parts; BuildDate does nothing while
        /// it is set.
        /// </summary>
        private bool _isSplittingDate;

        private DateTime? _datePart;
        public DateTime? DatePart
        {
            get => _datePart;
            set
            {
                SetProperty(ref _datePart, value);
                BuildDate();
            }
        }

        private TimeSpan _timePart;
        public TimeSpan TimePart
        {
            get => _timePart;
            set
            {
                SetProperty(ref _timePart, value);
                BuildDate();
            }
        }
     
        public ContextMenu TimePickerContextMenu
        {
            get => (ContextMenu)GetValue(TimePickerContextMenuProperty);
            set => SetValue(TimePickerContextMenuProperty, value);
        }

        public static readonly DependencyProperty TimePickerContextMenuProperty =
            DependencyProperty.Register(
                nameof(TimePickerContextMenu),
                typeof(ContextMenu),
                typeof(DateTimePicker));

        /// <summary>
        /// Has no setter, so OnDateChanged raises its change notice explicitly. Time editing is
        /// enabled only when a date is set.
        /// </summary>
        public bool TimePickerEnabled => Date.HasValue;

        private static void OnDateChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is DateTimePicker control)
            {
                // The parts are set one by one; rebuilding Date in between would push a new day
                // with the old time to the bound source.
                control._isSplittingDate = true;
                if (e.NewValue is DateTime dt)
                {
                    control.DatePart = dt.Date;
                    control.TimePart = dt.TimeOfDay;
                }
                else
                {
                    control.DatePart = null;
                    // A cleared date resets the time to midnight, so a day picked later starts at
                    // 00:00.
                    control.TimePart = TimeSpan.Zero;
                }
                control._isSplittingDate = false;
                control.OnPropertyChanged(nameof(TimePickerEnabled));
            }
        }

        private void BuildDate()
        {
            if (_isSplittingDate) return;
            // Example: a DatePart of 5 March and a TimePart of 14:30 give 5 March 14:30. A null
            // DatePart clears Date whatever TimePart holds.
            Date = DatePart.HasValue ? DatePart.Value.Date + TimePart : null;
        }      
    }
}
