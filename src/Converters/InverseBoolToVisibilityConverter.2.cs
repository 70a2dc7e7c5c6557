using Aufgaben.Base; // Basisklasse BaseValueConverter für standardisierte WPF-Konverter
using System;
using System.Globalization;
using System.Windows;

namespace Aufgaben.Converters
{
    /// <summary>
    /// Wandelt einen bool-Wert in ein Visibility-Wert (Visibility.Visible, Visibility.Hidden, Visibility.Collapsed) um: 
	/// true wird zu Visibility.Collapsed, false zu Visibility.Visible.
    /// </summary>
    public class InverseBoolToVisibilityConverter : BaseValueConverter<InverseBoolToVisibilityConverter>
    {
        /// <summary>
		/// Konvertierung von bool in Visibility: true -> Collapsed, false -> Visible.
        /// </summary>
        /// <param name="value">Der bool-Wert</param>
        /// <param name="targetType">Zieltyp</param>
        /// <param name="parameter">Parameter (nicht verwendet)</param>
        /// <param name="culture">Culture-Info (nicht verwendet)</param>
		/// <returns>Visibility.Collapsed oder Visibility.Visible</returns>
        public override object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture) =>
			(bool)value ? Visibility.Collapsed : Visibility.Visible;

        /// <summary>
		/// Konvertierung von Visibility in bool: Collapsed -> true, sonst false.
        /// </summary>
        /// <param name="value">Der Visibility-Wert</param>
        /// <param name="targetType">Zieltyp</param>
        /// <param name="parameter">Parameter (nicht verwendet)</param>
        /// <param name="culture">Culture-Info (nicht verwendet)</param>
		/// <returns>true wenn Collapsed, sonst false</returns>
        public override object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture) =>
			(Visibility)value == Visibility.Collapsed;
    }
}
