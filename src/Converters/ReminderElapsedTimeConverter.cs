/*
 * Builds German text saying how long a reminder has been overdue, measured from the bound DateTime
 * to the local time now. Less than a minute, or a value that is not a DateTime, gives a generic
 * overdue message. Otherwise the largest unit is shown, followed by at most one smaller unit.
 */
using Aufgaben.Base;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Text;

namespace Aufgaben.Converters
{
    [SuppressMessage("", "IDE0060", Justification = "Binding-Framework schreibt TResult, culture vor")]
    public class ReminderElapsedTimeConverter : BaseValueConverter<ReminderElapsedTimeConverter>
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is not DateTime reminderTime)
            {
                return "Erinnerung ist überfällig";
            }

            // Because this uses DateTime.Now, the text is only as current as the last binding
            // update. A reminder time in the future gives a negative span and the generic message.
            TimeSpan timeSpan = DateTime.Now - reminderTime;
            if (timeSpan.TotalMinutes < 1)
            {
                return "Erinnerung ist überfällig";
            }

            StringBuilder builder = new StringBuilder("Überfällig seit ");
            // A span of 1 day, 5 hours and 20 minutes gives "Überfällig seit 1 Tag 5 Stunden".
            // Minutes are dropped at this level, and the hour part is left out when it is zero.
            if (timeSpan.TotalDays >= 1)
            {
                // The cast truncates, so 2.9 days shows as 2 days.
                int days = (int)timeSpan.TotalDays;
                builder.Append(days == 1 ? "1 Tag" : $"{days} Tagen");
                if (timeSpan.Hours > 0)
                {
                    builder.Append(timeSpan.Hours == 1 ? " 1 Stunde" : $" {timeSpan.Hours} Stunden");
                }
            }
            else if (timeSpan.TotalHours >= 1)
            {
                // Example: 90 minutes gives 1 hour plus the leftover 30 minutes, that is "1 Stunde
                // 30 Minuten".
                int hours = (int)timeSpan.TotalHours;
                builder.Append(hours == 1 ? "1 Stunde" : $"{hours} Stunden");
                if (timeSpan.Minutes > 0)
                {
                    builder.Append(timeSpan.Minutes == 1 ? " 1 Minute" : $" {timeSpan.Minutes} Minuten");
                }
            }
            else
            {
                int minutes = (int)timeSpan.TotalMinutes;
                builder.Append(minutes == 1 ? "1 Minute" : $"{minutes} Minuten");
            }

            return builder.ToString();
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
