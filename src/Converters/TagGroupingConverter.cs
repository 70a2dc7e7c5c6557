/*
 * Turns a task's tag list into the groups it belongs to and drops blank tags. A task without
 * usable tags, or a value that is not a sequence of strings, goes into a single "Ohne Tags" group.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;

namespace Aufgaben.Converters
{
    public class TagGroupingConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is IEnumerable<string> tags)
            {
                // Empty and whitespace-only tags are filtered out, so they never become group
                // names.
                List<string> cleaned = tags.Where(tag => !string.IsNullOrWhiteSpace(tag)).ToList();
                if (cleaned.Count > 0)
                {
                    return cleaned;
                }
            }

            return new List<string> { "Ohne Tags" };
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
