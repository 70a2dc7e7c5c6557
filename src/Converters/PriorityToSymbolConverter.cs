/*
 * Picks an arrow symbol for an integer priority. Magnitudes of 3 or more get a double arrow and 1
 * or 2 a single arrow, while 0 and non-int input get no symbol.
 */
using Aufgaben.Base;
using System;
using System.Globalization;

namespace Aufgaben.Converters
{
    public class PriorityToSymbolConverter : BaseValueConverter<PriorityToSymbolConverter>
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is int priority)
            {
                // The first matching arm wins, so the <= -3 arm must come before <= -1. Otherwise
                // -4 would get the single down arrow.
                return priority switch
                {
                    >= 3 => "⏫",
                    >= 1 => "↑",
                    <= -3 => "⏬",
                    <= -1 => "↓",
                    _ => string.Empty
                };
            }

            return string.Empty;
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
