/*
 * Groups tasks by integer priority into four bands with German labels. GetGroupRank gives the sort
 * order and GetGroupName the label. The label is always derived from the rank, so the two stay
 * consistent.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Aufgaben.Converters
{
    public class PriorityGroupingConverter : IValueConverter
    {
        public static int GetGroupRank(int priority)
        {
            // Arms are tried top to bottom. For example, 5 gives 0, 2 gives 1 and -4 gives 3. Only
            // 0 reaches the default rank 2.
            return priority switch
            {
                >= 3 => 0,
                >= 1 => 1,
                <= -1 => 3,
                _ => 2
            };
        }

        public static string GetGroupName(int priority)
        {
            return GetGroupRank(priority) switch
            {
                0 => "Priorität: Sehr hoch",
                1 => "Priorität: Erhöht",
                3 => "Priorität: Niedrig",
                _ => "Priorität: Normal"
            };
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is int priority)
            {
                return GetGroupName(priority);
            }

            // A value that is not an int gets the same label as priority 0.
            return "Priorität: Normal";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
