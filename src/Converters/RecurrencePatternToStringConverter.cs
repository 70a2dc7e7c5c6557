/*
 * Shows a recurrence pattern through its own ToString. Null or any other type gives empty text,
 * and it cannot convert back.
 */
using Aufgaben.Base;
using Aufgaben.Model;
using System;
using System.Globalization;

namespace Aufgaben.Converters
{
    internal class RecurrencePatternToStringConverter : BaseValueConverter<RecurrencePatternToStringConverter>
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is not RecurrencePattern recurrencePattern)
            {
                return string.Empty;
            }

            return recurrencePattern.ToString();
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
