/*
 * Shows a modal dialog that asks for an amount and a unit for postponing either a due date or a
 * reminder. The mode picks which three units label the radio buttons, and in reminder mode it also
 * changes the title and the input limits. After ShowDialog returns true, the caller reads
 * PostponeValue and PostponeUnit.
 */
using System.Windows;
using System.Windows.Controls;
using Aufgaben.Model;

namespace Aufgaben.View
{
    public partial class PostponeDueDateView : Window
    {
        private static readonly PostponeUnit[] DueDateUnits =
        [
            PostponeUnit.Tage,
            PostponeUnit.Arbeitstage,
            PostponeUnit.Wochen
        ];

        private static readonly PostponeUnit[] ReminderUnits =
        [
            PostponeUnit.Minuten,
            PostponeUnit.Stunden,
            PostponeUnit.Tage
        ];

        // Units of the current mode; index 0/1/2 maps to RadioButtonUnit1/2/3.
        private readonly PostponeUnit[] _units;

        /// <summary>
        /// With no argument, the dialog opens in due-date mode.
        /// </summary>
        public PostponeDueDateView() : this(PostponeMode.DueDate) { }

        public PostponeDueDateView(PostponeMode mode)
        {
            InitializeComponent();

            // Both arrays hold exactly three units, which matches the indexes 0 to 2 used here and
            // in PostponeUnit.
            _units = mode == PostponeMode.Reminder ? ReminderUnits : DueDateUnits;
            RadioButtonUnit1.Content = _units[0].ToString();
            RadioButtonUnit2.Content = _units[1].ToString();
            RadioButtonUnit3.Content = _units[2].ToString();

            if (mode == PostponeMode.Reminder)
            {
                Title = "Erinnerung verschieben";
                // In reminder mode the unit can be minutes, so the limit of 1440 equals one day in
                // minutes; due-date mode keeps the input settings from the XAML.
                InputBoxValue.MaxValue = 1440;
                InputBoxValue.BigIncrementValue = 15;
                InputBoxValue.Value = 30;
            }
        }

        public int PostponeValue => InputBoxValue.Value;

        public PostponeUnit PostponeUnit
        {
            get
            {
                if (RadioButtonUnit2.IsChecked == true) return _units[1];
                if (RadioButtonUnit3.IsChecked == true) return _units[2];
                // The first unit is also returned when no radio button is checked.
                return _units[0];
            }
        }

        private void ButtonOk_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult closes a window shown with ShowDialog and becomes its return
            // value.
            DialogResult = true;
        }

        private void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            InputBoxValue.Focus();
        }
    }
}
