using Aufgaben.View.Util;
using System;
using System.Windows;
using System.Windows.Input;

namespace Aufgaben.View
{
    /// <summary>
    /// Small modal dialog for entering a name - currently used to name a new
    /// task template being saved from an existing task (Aufgaben-Vorlagen).
    /// </summary>
    public partial class TemplateNameView : Window
    {
        /// <summary>
        /// The name entered by the user after a successful (=true) return.
        /// </summary>
        public string TemplateName { get; private set; } = string.Empty;

        /// <summary>
        /// Optional; when null, names are not checked for duplicates.
        /// </summary>
        private readonly Func<string, bool>? _isNameTaken;

        public TemplateNameView(string suggestedName, Func<string, bool>? isNameTaken = null)
        {
            _isNameTaken = isNameTaken;
            InitializeComponent();
            TextBoxName.Text = suggestedName;
            // Focus and select-all wait for Loaded, so typing replaces the suggested name.
            Loaded += (_, _) =>
            {
                TextBoxName.Focus();
                TextBoxName.SelectAll();
            };
        }

        private void ButtonSave_Click(object sender, RoutedEventArgs e)
        {
            // DialogResult is set only for a valid name; setting it closes the modal dialog,
            // otherwise the dialog stays open with the message.
            if (TryCommit()) { DialogResult = true; }
        }

        /// <summary>
        /// Validates the entered name and, if valid, stores it in
        /// <see cref="TemplateName"/>. Used by <see cref="ButtonSave_Click"/>.
        /// </summary>
        public bool TryCommit()
        {
            string name = TextBoxName.Text.Trim();

            if (string.IsNullOrWhiteSpace(name))
            {
                ShowValidation("Bitte einen Namen für die Vorlage eingeben.");
                return false;
            }
            // The callback receives the trimmed name and decides on case sensitivity.
            if (_isNameTaken?.Invoke(name) == true)
            {
                ShowValidation($"Es gibt bereits eine Vorlage mit dem Namen „{name}“.");
                return false;
            }

            TemplateName = name;
            return true;
        }

        private void ShowValidation(string message)
        {
            TextValidation.Text = message;
            TextValidation.Visibility = Visibility.Visible;
            TextBoxName.Focus();
        }

        private void TextBoxName_KeyDown(object sender, KeyEventArgs e)
        {
            // Any key press hides the message until the next save attempt.
            if (TextValidation.Visibility == Visibility.Visible)
            {
                TextValidation.Visibility = Visibility.Collapsed;
            }
        }
    }
}
