// Stand-in for the PsWpfMessageDialog library's dialog window (outside code that can't be had here):
// title, symbol, headline, message, optional details, the asked buttons and an optional
// "don't show again" box. Result holds the button pressed (None when closed otherwise).
using System.Windows;
using System.Windows.Controls;
using PsWpfMessageDialog.Core;
using PsWpfMessageDialog.Model;

namespace PsWpfMessageDialog.Dialogs;

public class MessageDialogWindow : Window
{
    public MessageDialogResult Result { get; private set; } = MessageDialogResult.None;

    public MessageDialogWindow(string title, string headline, string message, MessageDialogType type,
        MessageDialogButtons buttons, string? details, string? firstButtonCaption, string? secondButtonCaption,
        string detailsHeader, DoNotShowAgainOptions? doNotShowAgainOptions)
    {
        Title = title;
        SizeToContent = SizeToContent.WidthAndHeight;
        ResizeMode = ResizeMode.NoResize;
        ShowInTaskbar = false;
        MaxWidth = 560;

        var text = new StackPanel { Margin = new Thickness(0, 0, 0, 12) };
        text.Children.Add(new TextBlock { Text = headline, FontSize = 16, FontWeight = FontWeights.SemiBold, TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 0, 0, 8) });
        text.Children.Add(new TextBlock { Text = message, TextWrapping = TextWrapping.Wrap });
        if (!string.IsNullOrEmpty(details))
            text.Children.Add(new Expander { Header = detailsHeader, Margin = new Thickness(0, 8, 0, 0), Content = new TextBox { Text = details, IsReadOnly = true, TextWrapping = TextWrapping.Wrap, MaxHeight = 200, VerticalScrollBarVisibility = ScrollBarVisibility.Auto } });

        var head = new DockPanel();
        var symbol = new TextBlock { Text = DialogButtons.Symbol(type), FontSize = 28, FontWeight = FontWeights.Bold, Margin = new Thickness(0, 0, 16, 0), VerticalAlignment = VerticalAlignment.Top };
        DockPanel.SetDock(symbol, Dock.Left);
        head.Children.Add(symbol);
        head.Children.Add(text);

        var bottom = new DockPanel { LastChildFill = false };
        CheckBox? doNotShowAgain = null;
        if (doNotShowAgainOptions is not null)
        {
            doNotShowAgain = new CheckBox { Content = doNotShowAgainOptions.Text, IsChecked = doNotShowAgainOptions.IsChecked, VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 16, 0) };
            DockPanel.SetDock(doNotShowAgain, Dock.Left);
            bottom.Children.Add(doNotShowAgain);
            Closed += (_, _) => doNotShowAgainOptions.IsChecked = doNotShowAgain.IsChecked == true;
        }
        var buttonPanel = new StackPanel { Orientation = Orientation.Horizontal };
        DockPanel.SetDock(buttonPanel, Dock.Right);
        bottom.Children.Add(buttonPanel);
        var set = DialogButtons.For(buttons, firstButtonCaption, secondButtonCaption);
        for (var i = 0; i < set.Count; i++)
        {
            var (caption, result) = set[i];
            var button = new Button { Content = caption, MinWidth = 80, Margin = new Thickness(8, 0, 0, 0), IsDefault = i == 0, IsCancel = i == set.Count - 1 };
            button.Click += (_, _) =>
            {
                Result = result;
                Close();
            };
            buttonPanel.Children.Add(button);
        }

        var root = new DockPanel { Margin = new Thickness(16) };
        DockPanel.SetDock(bottom, Dock.Bottom);
        root.Children.Add(bottom);
        root.Children.Add(head);
        Content = root;
    }
}
