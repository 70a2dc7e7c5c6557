// Stand-in for PsCustomControls.PsIntegerInputBox (outside code that can't be had here):
// a text box for a whole number between MinValue and MaxValue. Up/Down change it by 1,
// PageUp/PageDown by BigIncrementValue; Value binds two-way by default.
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PsCustomControls;

public class PsIntegerInputBox : TextBox
{
    public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
        nameof(Value), typeof(int), typeof(PsIntegerInputBox),
        new FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
            (d, _) => ((PsIntegerInputBox)d).ShowValue(), (d, v) => ((PsIntegerInputBox)d).Clamp((int)v)));

    public static readonly DependencyProperty MaxValueProperty = DependencyProperty.Register(
        nameof(MaxValue), typeof(int), typeof(PsIntegerInputBox),
        new PropertyMetadata(int.MaxValue, (d, _) => d.CoerceValue(ValueProperty)));

    public static readonly DependencyProperty MinValueProperty = DependencyProperty.Register(
        nameof(MinValue), typeof(int), typeof(PsIntegerInputBox),
        new PropertyMetadata(0, (d, _) => d.CoerceValue(ValueProperty)));

    public static readonly DependencyProperty BigIncrementValueProperty = DependencyProperty.Register(
        nameof(BigIncrementValue), typeof(int), typeof(PsIntegerInputBox), new PropertyMetadata(10));

    public int Value { get => (int)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
    public int MaxValue { get => (int)GetValue(MaxValueProperty); set => SetValue(MaxValueProperty, value); }
    public int MinValue { get => (int)GetValue(MinValueProperty); set => SetValue(MinValueProperty, value); }
    public int BigIncrementValue { get => (int)GetValue(BigIncrementValueProperty); set => SetValue(BigIncrementValueProperty, value); }

    public PsIntegerInputBox()
    {
        Text = "0";
        HorizontalContentAlignment = HorizontalAlignment.Right;
    }

    private int Clamp(int value) => Math.Max(MinValue, Math.Min(MaxValue, value));

    private void ShowValue()
    {
        var text = Value.ToString(CultureInfo.CurrentCulture);
        if (Text != text) Text = text;
    }

    protected override void OnPreviewTextInput(TextCompositionEventArgs e)
    {
        e.Handled = !e.Text.All(c => char.IsDigit(c) || (c == '-' && MinValue < 0));
        base.OnPreviewTextInput(e);
    }

    protected override void OnTextChanged(TextChangedEventArgs e)
    {
        base.OnTextChanged(e);
        if (int.TryParse(Text, NumberStyles.Integer, CultureInfo.CurrentCulture, out var parsed))
            Value = parsed;
    }

    protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
    {
        base.OnLostKeyboardFocus(e);
        ShowValue();
    }

    protected override void OnPreviewKeyDown(KeyEventArgs e)
    {
        var step = e.Key switch
        {
            Key.Up => 1,
            Key.Down => -1,
            Key.PageUp => BigIncrementValue,
            Key.PageDown => -BigIncrementValue,
            _ => 0
        };
        if (step != 0)
        {
            Value = Clamp((int)Math.Clamp((long)Value + step, int.MinValue, int.MaxValue));
            ShowValue();
            e.Handled = true;
        }
        base.OnPreviewKeyDown(e);
    }
}
