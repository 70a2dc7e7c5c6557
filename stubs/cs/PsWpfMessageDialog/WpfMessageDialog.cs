// Stand-in for the PsWpfMessageDialog library's entry point (outside code that can't be had here):
// shows MessageDialogWindow modally over owner and returns the button pressed.
using System.Windows;
using PsWpfMessageDialog.Dialogs;
using PsWpfMessageDialog.Model;

namespace PsWpfMessageDialog.View;

public static class WpfMessageDialog
{
    public static MessageDialogResult Show(Window? owner, string title, string headline, string message,
        MessageDialogType messageDialogType = MessageDialogType.Info,
        MessageDialogButtons messageDialogButtons = MessageDialogButtons.OK,
        string? details = null, string? firstButtonCaption = null, string? secondButtonCaption = null,
        string detailsHeader = "Details", DoNotShowAgainOptions? doNotShowAgainOptions = null)
    {
        var window = new MessageDialogWindow(title, headline, message, messageDialogType, messageDialogButtons,
            details, firstButtonCaption, secondButtonCaption, detailsHeader, doNotShowAgainOptions);
        if (owner is not null && owner.IsVisible)
        {
            window.Owner = owner;
            window.WindowStartupLocation = WindowStartupLocation.CenterOwner;
        }
        else
        {
            window.WindowStartupLocation = WindowStartupLocation.CenterScreen;
        }
        window.ShowDialog();
        return window.Result;
    }
}
