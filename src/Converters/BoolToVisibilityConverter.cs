using Aufgaben.Base;
using System;
using System.Globalization;
using System.Windows;

namespace Aufgaben.Converters
{
    /// <summary>
    /// Wandelt einen bool-Wert in ein Visibility-Wert um: true wird zu Visibility.Visible, false zu Visibility.Collapsed.
    /// </summary>
    public class BoolToVisibilityConverter : BaseValueConverter<BoolToVisibilityConverter>
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Throws if value is null or not a bool. False maps to Collapsed, so the element takes
            // no layout space.
            return (bool)value ? Visibility.Visible : Visibility.Collapsed;
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Hidden converts back to false.
            return (Visibility)value == Visibility.Visible;
        }
    }
}
