/*
 * Sorts due dates into named buckets relative to today so a task list can be grouped. GetGroupRank
 * maps a date to a rank from 0 to 7, GetGroupName turns that rank into a German label, and Convert
 * gives bindings that label. Conversion works one way only.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Aufgaben.Converters
{
    public class DueDateGroupingConverter : IValueConverter
    {
        // Numeric rank used to sort groups in a sensible order.
        public static int GetGroupRank(DateTime? value)
        {
            // A missing due date gets rank 7, which sorts after every dated bucket and falls
            // through to the default label.
            if (!value.HasValue)
            {
                return 7;
            }

            // Only the calendar date counts, so a task due at 23:59 today still gets rank 2.
            DateTime date = value.Value.Date;
            DateTime today = DateTime.Today;

            // The checks run in order, so each one sees only dates that failed the earlier checks.
            // With today the 10th, the 15th is before the 17th and gets 4. The 17th itself is not
            // before the 17th and gets 5.
            if (date < today.AddDays(-1))
            {
                return 0;
            }

            if (date == today.AddDays(-1))
            {
                return 1;
            }

            if (date == today)
            {
                return 2;
            }

            if (date == today.AddDays(1))
            {
                return 3;
            }

            if (date < today.AddDays(7))
            {
                return 4;
            }

            if (date < today.AddDays(30))
            {
                return 5;
            }

            return 6;
        }

        public static string GetGroupName(DateTime? value)
        {
            return GetGroupRank(value) switch
            {
                0 => "früher",
                1 => "gestern",
                2 => "heute",
                3 => "morgen",
                4 => "in den nächsten 7 Tagen",
                5 => "in den nächsten 30 Tagen",
                6 => "später",
                _ => "keine Fälligkeit"
            };
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Values that are not DateTime become null through the as-cast, so they are labelled
            // as having no due date.
            return GetGroupName(value as DateTime?);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
