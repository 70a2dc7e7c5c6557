using System.Windows;
using System.Windows.Input;

namespace Aufgaben.View;

/// <summary>Modal dialog asking for the name of a tag to add to
/// one or more tasks. After a successful validation, <see cref="TagName"/>
/// contains the trimmed name entered by the user.</summary>
public partial class TagNameView : Window
{
    /// <summary>The entered tag name, valid only after
    /// <see cref="TryCommit"/> returned true.</summary>
    public string TagName { get; private set; } = string.Empty;

    /// <param name="taskCount">Number of tasks the tag will be added to;
    /// drives the wording of the description line.</param>
    public TagNameView(int taskCount)
    {
        InitializeComponent();

        // Singular and plural wording for the German description.
        TextDescription.Text = taskCount == 1
            ? "Das Tag wird der ausgewählten Aufgabe hinzugefügt."
            : $"Das Tag wird allen {taskCount} ausgewählten Aufgaben hinzugefügt.";

        // Focus is set on Loaded because the text box cannot take focus before the window is
        // shown.
        Loaded += (_, _) => TextBoxTag.Focus();
    }

    private void ButtonAdd_Click(object sender, RoutedEventArgs e)
    {
        // Setting DialogResult closes the modal dialog; on failed validation it stays open with
        // the message visible.
        if (TryCommit())
            DialogResult = true;
    }

    /// <summary>Validates the current input, captures the trimmed name into
    /// <see cref="TagName"/> and reports whether the dialog may close.</summary>
    public bool TryCommit()
    {
        // Trimming happens before the check, so input made only of spaces counts as empty.
        var name = TextBoxTag.Text.Trim();
        if (string.IsNullOrWhiteSpace(name))
        {
            ShowValidation("Bitte einen Namen für das Tag eingeben.");
            return false;
        }

        // TagName is only assigned on success, so it keeps its previous value after a failed
        // attempt.
        TagName = name;
        return true;
    }

    private void ShowValidation(string message)
    {
        TextValidation.Text = message;
        TextValidation.Visibility = Visibility.Visible;
        // Focus returns to the input so the user can correct it right away.
        TextBoxTag.Focus();
    }

    private void TextBoxTag_KeyDown(object sender, KeyEventArgs e)
    {
        // Hide validation message once the user starts typing again.
        if (TextValidation.Visibility == Visibility.Visible)
            TextValidation.Visibility = Visibility.Collapsed;
    }
}
