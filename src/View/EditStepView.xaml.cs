using Aufgaben.Model;
using System.Windows;

namespace Aufgaben.View
{
    /// <summary>
    /// Logik für die Detailansicht eines Schrittes einer Aufgabe.
    /// </summary>
    public partial class EditStepView : Window
    {
        /// <summary>
        /// New-step mode: starts from an empty TaskStep and keeps the default title from the XAML.
        /// </summary>
        public EditStepView()
        {
            InitializeComponent();
            TaskStep = new TaskStep();
            // Set after the property: it raises no change notification for the bindings.
            DataContext = this;
        }
        /// <summary>
        /// Edits a copy of the step so that cancelling discards changes; the caller reads TaskStep
        /// only after the dialog returns true.
        /// </summary>
        public EditStepView(TaskStep step)
        {
            InitializeComponent();
            if (step == null)
            {
                throw new ArgumentNullException(nameof(step), "Der Schritt darf nicht null sein.");
            }
            TaskStep = new();
            TaskStep.UpdateFrom(step);
            DataContext = this;
            this.Title = "Schritt bearbeiten";
        }
        /// <summary>Der zu bearbeitende Schritt.</summary>
        public TaskStep TaskStep { get; set; }

        private void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        /// <summary>
        /// Setting DialogResult closes the modal window and makes ShowDialog return this value.
        /// </summary>
        private void ButtonSave_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            TextBoxStepTitle.Focus();
        }
    }
}
