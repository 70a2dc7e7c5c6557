using Aufgaben.Base;
using System;
using System.Globalization;
using System.Windows;

namespace Aufgaben.Converters
{
    /// <summary>
    /// Wandelt einen bool-Wert in ein Visibility-Wert um: true wird zu Visibility.Collapsed, false zu Visibility.Visible.
    /// </summary>
    public class InverseBoolToVisibilityConverter : BaseValueConverter<InverseBoolToVisibilityConverter>
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The inverse of BoolToVisibilityConverter: true collapses the element. Throws on null
            // or non-bool. Hidden converts back to false.
            return (bool)value ? Visibility.Collapsed : Visibility.Visible;
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (Visibility)value == Visibility.Collapsed;
        }
    }
}
