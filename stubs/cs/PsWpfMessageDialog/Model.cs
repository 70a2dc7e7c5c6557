// Stand-in for the PsWpfMessageDialog library's model types (outside code that can't be had here):
// the values Aufgaben names. Where it names one value two ways, both names stand for the same value.
namespace PsWpfMessageDialog.Model;

public enum MessageDialogType
{
    Info,
    Information = Info,
    InformationInfo,
    Question,
    Warning,
    Error,
    ErrorInfo
}

public enum MessageDialogButtons
{
    OK,
    Ok = OK,
    OKCancel,
    YesNo
}

public enum MessageDialogResult
{
    None,
    OK,
    Cancel,
    Yes,
    No
}

/// <summary>Asks the dialog for a "don't show again" box; IsChecked holds its state after the dialog closed.</summary>
public class DoNotShowAgainOptions
{
    public DoNotShowAgainOptions(string text)
    {
        Text = text;
    }

    public string Text { get; }

    public bool IsChecked { get; set; }
}
