using Aufgaben.Base; // Basisklasse BaseValueConverterfür standardisierte WPF-Konverter
using System;
using System.Globalization;
using System.Windows;

namespace Aufgaben.Converters
{
    /// <summary>
    /// Wandelt einen bool-Wert in ein Visibility-Wert (Visibility.Visible, Visibility.Hidden, Visibility.Collapsed) um: 
    /// true wird zu Visibility.Visible, false zu Visibility.Collapsed.
    /// </summary>
    public class BoolToVisibilityConverter : BaseValueConverter<BoolToVisibilityConverter>
    {
        /// <summary>
        /// Konvertierung von bool in Visibility: true -> Visible, false -> Collapsed.
        /// </summary>
        /// <param name="value">Der bool-Wert</param>
        /// <param name="targetType">Zieltyp</param>
        /// <param name="parameter">Parameter (nicht verwendet)</param>
        /// <param name="culture">Culture-Info (nicht verwendet)</param>
        /// <returns>Visibility.Visible oder Visibility.Collapsed</returns>
        public override object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture) =>
            (bool)value ? Visibility.Visible : Visibility.Collapsed;

        /// <summary>
        /// Konvertierung von Visibility in bool: Visible -> true, sonst false.
        /// </summary>
        /// <param name="value">Der Visibility-Wert</param>
        /// <param name="targetType">Zieltyp</param>
        /// <param name="parameter">Parameter (nicht verwendet)</param>
        /// <param name="culture">Culture-Info (nicht verwendet)</param>
        /// <returns>true wenn Visible, sonst false</returns>
        public override object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture) =>
            (Visibility)value == Visibility.Visible;
    }
}
