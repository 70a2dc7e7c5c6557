// Stand-in for the PsWpfMessageDialog library (outside code that can't be had here):
// which buttons a MessageDialogButtons value asks for, with their captions and results.
using PsWpfMessageDialog.Model;

namespace PsWpfMessageDialog.Core;

public static class DialogButtons
{
    public static IReadOnlyList<(string Caption, MessageDialogResult Result)> For(
        MessageDialogButtons buttons, string? firstCaption = null, string? secondCaption = null) => buttons switch
    {
        MessageDialogButtons.YesNo => [(firstCaption ?? "Ja", MessageDialogResult.Yes), (secondCaption ?? "Nein", MessageDialogResult.No)],
        MessageDialogButtons.OKCancel => [(firstCaption ?? "OK", MessageDialogResult.OK), (secondCaption ?? "Abbrechen", MessageDialogResult.Cancel)],
        _ => [(firstCaption ?? "OK", MessageDialogResult.OK)]
    };

    public static string Symbol(MessageDialogType type) => type switch
    {
        MessageDialogType.Question => "?",
        MessageDialogType.Warning => "!",
        MessageDialogType.Error or MessageDialogType.ErrorInfo => "\u2716",
        _ => "i"
    };
}
