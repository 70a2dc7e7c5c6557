using Aufgaben.Model;
using Aufgaben.View.Util;
using System.Windows;

namespace Aufgaben.View
{
    /// <summary>
    /// Lets the user choose which aspects the randomly generated test tasks
    /// should carry (Erinnerungen, Folgeaufgaben, Terminserien, Schritte)
    /// and how many of them to generate.
    /// </summary>
    public partial class TestTaskOptionsView : Window
    {
        /// <summary>
        /// Result of the dialog; only valid after it returned true.
        /// </summary>
        public TestTaskOptions Options { get; } = new();


        public TestTaskOptionsView()
        {
            InitializeComponent();
        }

        private void ButtonOk_Click(object sender, RoutedEventArgs e)
        {
            // Values are copied only on OK; after cancel, Options keeps its defaults. No ranges
            // are checked here.
            Options.Count = InputBoxCount.Value;
            Options.DaysInPast = InputBoxDaysPast.Value;
            Options.DaysInFuture = InputBoxDaysFuture.Value;
            // IsChecked is nullable; only true counts, and an indeterminate state is treated as
            // false.
            Options.IncludeReminders = CheckBoxReminders.IsChecked == true;
            Options.IncludeRecurring = CheckBoxRecurring.IsChecked == true;
            Options.IncludeFollowUps = CheckBoxFollowUps.IsChecked == true;
            Options.IncludeSteps = CheckBoxSteps.IsChecked == true;
            Options.IncludeLinks = CheckBoxLinks.IsChecked == true;
            Options.IncludeNotes = CheckBoxNotes.IsChecked == true;
            Options.IncludeTags = CheckBoxTags.IsChecked == true;
            Options.IncludeCompleted = CheckBoxCompleted.IsChecked == true;
            Options.VaryPriorities = CheckBoxPriorities.IsChecked == true;
            Options.DeleteExisting = CheckBoxDeleteExisting.IsChecked == true;
            // Setting DialogResult closes the dialog and makes ShowDialog return true.
            DialogResult = true;
        }

        private void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            // The cancel button has IsCancel, so Escape ends here too.
            DialogResult = false;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            InputBoxCount.Focus();
        }
    }
}
