/*
 * Maps an integer priority to a category key using the same bands as the priority grouping: 3 and
 * up is very-high, 1 to 2 is elevated, -1 and below is low, and 0 is normal. Conversion works one
 * way only.
 */
using Aufgaben.Base;
using System;
using System.Globalization;

namespace Aufgaben.Converters
{
    public class PriorityToCategoryConverter : BaseValueConverter<PriorityToCategoryConverter>
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is int priority)
            {
                return priority switch
                {
                    >= 3 => "very-high",
                    >= 1 => "elevated",
                    <= -1 => "low",
                    _ => "normal"
                };
            }

            // Non-int input is treated like priority 0.
            return "normal";
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
