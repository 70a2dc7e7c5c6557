/*
 * Date arithmetic for postponing tasks: unit-to-TimeSpan conversion, adding weekdays, and the end
 * of the week. The methods share no state and can be called in any order.
 */
using Aufgaben.Model;
using System;

namespace Aufgaben.Classes
{
    public static class DateHelper
    {
        /// <summary>
        /// Any unit not listed here throws. Negative values give negative spans.
        /// </summary>
        public static TimeSpan GetPostponeOffset(int value, PostponeUnit unit)
        {
            switch (unit)
            {
                case PostponeUnit.Minuten:
                    return TimeSpan.FromMinutes(value);

                case PostponeUnit.Stunden:
                    return TimeSpan.FromHours(value);

                case PostponeUnit.Tage:
                    return TimeSpan.FromDays(value);

                case PostponeUnit.Wochen:
                    return TimeSpan.FromDays(value * 7);

                default:
                    throw new ArgumentOutOfRangeException(
                        nameof(unit),
                        unit,
                        "Diese Einheit lässt sich nicht in einen festen Zeitraum umrechnen.");
            }
        }

        /// <summary>
        /// Arbeitstage addieren (Samstag und Sonntag werden übersprungen)
        /// </summary>
        public static DateTime AddWorkingDays(DateTime start, int days)
        {
            // Counts only days that are not Saturday or Sunday and keeps the time of day. A Friday
            // plus one gives Monday. Zero or negative days return start unchanged.
            DateTime result = start;
            int remaining = days;

            while (remaining > 0)
            {
                result = result.AddDays(1);

                if (result.DayOfWeek != DayOfWeek.Saturday &&
                    result.DayOfWeek != DayOfWeek.Sunday)
                {
                    remaining--;
                }
            }

            return result;
        }

        /// <summary>
        /// Sonntag, der dem übergebenen Datum folgt. (Falls das Datum bereits der Sonntag ist, wird dieser zurückgegeben.)
        /// </summary>
        public static DateTime EndOfWeek(DateTime date)
        {
            DateTime d = date.Date;
            // Wednesday (3) gives (0 − 3 + 7) % 7 = 4, so the following Sunday. Sunday gives 0, so
            // the same day. The time is dropped to midnight.
            int daysUntilSunday = ((int)DayOfWeek.Sunday - (int)d.DayOfWeek + 7) % 7;
            return d.AddDays(daysUntilSunday);
        }
    }
}
