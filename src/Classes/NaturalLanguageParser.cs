/*
 * Parses a quick-entry line in a fixed order: tags are collected first, then one recurrence
 * phrase, one time and one date form are each cut out of the remaining text, and what is left
 * becomes the title. Each cut replaces the match with a space, so later patterns never see text an
 * earlier one consumed. The date and time then fill DueDate and ReminderDateTime, and a recurrence
 * yields a RecurrencePattern starting on the due date.
 */
using Aufgaben.Model;
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace Aufgaben.Classes
{
    /// <summary>
    /// Liest aus dem Schnelleingabe-Text Datum, Uhrzeit, #Tags und Wiederholung, z. B.
    /// "Präsentation morgen 12:00 #arbeit" oder "Müll rausbringen jeden Montag". Was nicht erkannt
    /// wird, bleibt als Titel stehen.
    /// </summary>
    public static class NaturalLanguageParser
    {
        private const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.CultureInvariant;

        /// <summary>
        /// Index = (int)DayOfWeek, so a match's position in this array is its weekday.
        /// </summary>
        private static readonly string[] WeekdayNames =
            ["sonntag", "montag", "dienstag", "mittwoch", "donnerstag", "freitag", "samstag"];

        private static readonly string WeekdayPattern = string.Join("|", WeekdayNames);

        // A tag starts at the beginning or after white space, so "C#" is no tag.
        private static readonly Regex TagRegex = new(@"(?<!\S)#(?<tag>[\p{L}\p{N}_\-]+)", Options);
        /// <summary>
        /// The recurrence patterns run before the date patterns, so "jeden Montag" is consumed as a
        /// series and not read as next Monday's date.
        /// </summary>
        private static readonly Regex WeekdayRecurrenceRegex = new(@"\bjeden\s+(?<w>" + WeekdayPattern + @")\b", Options);
        private static readonly Regex DailyRegex = new(@"\b(?:täglich|jeden\s+tag)\b", Options);
        private static readonly Regex WeeklyRegex = new(@"\b(?:wöchentlich|jede\s+woche)\b", Options);
        private static readonly Regex MonthlyRegex = new(@"\b(?:monatlich|jeden\s+monat)\b", Options);
        // "12:00", "9:30 Uhr", "um 14 Uhr".
        private static readonly Regex TimeRegex = new(@"\b(?:um\s+)?(?<h>[01]?\d|2[0-3])(?::(?<m>[0-5]\d)(?!\d)(?:\s*uhr\b)?|\s*uhr\b)", Options);
        // "15.03.", "15.3.2026", "am 1.4.26"; "1.2.3" (a version) is no date.
        private static readonly Regex DateRegex = new(@"\b(?:(?:am|bis)\s+)?(?<d>\d{1,2})\.(?<mo>\d{1,2})\.(?<y>\d{4}|\d{2})?(?![\d.])", Options);
        /// <summary>
        /// An optional "bis" is cut out with the word, so "bis morgen" leaves no stray "bis" in the
        /// title.
        /// </summary>
        private static readonly Regex DayWordRegex = new(@"\b(?:bis\s+)?(?<w>übermorgen|morgen|heute)\b", Options);
        /// <summary>
        /// The prefixes "am", "bis", "nächsten" and "kommenden" are removed with the weekday;
        /// "nächsten Montag" gives the same day as "Montag".
        /// </summary>
        private static readonly Regex WeekdayRegex = new(@"\b(?:(?:am|bis)\s+)?(?:(?:nächsten|kommenden)\s+)?(?<w>" + WeekdayPattern + @")\b", Options);

        public static NaturalLanguageParserResult Parse(string text)
        {
            var result = new NaturalLanguageParserResult();
            var rest = text ?? string.Empty;
            var today = DateTime.Today;

            foreach (Match tag in TagRegex.Matches(rest))
            {
                var name = tag.Groups["tag"].Value;
                // Tags keep the spelling of their first occurrence: "#Arbeit #arbeit" adds only
                // "Arbeit".
                if (!result.Tags.Contains(name, StringComparer.OrdinalIgnoreCase))
                    result.Tags.Add(name);
            }
            rest = TagRegex.Replace(rest, " ");

            RecurrenceType recurrence = RecurrenceType.None;
            DayOfWeek? recurrenceDay = null;
            // Only the first matching recurrence kind counts; in "täglich jede Woche" the words
            // "jede Woche" stay in the title.
            if (Take(WeekdayRecurrenceRegex, ref rest) is { } weekdayRecurrence)
            {
                recurrence = RecurrenceType.Weekly;
                recurrenceDay = WeekdayOf(weekdayRecurrence);
            }
            else if (Take(DailyRegex, ref rest) is not null) recurrence = RecurrenceType.Daily;
            else if (Take(WeeklyRegex, ref rest) is not null) recurrence = RecurrenceType.Weekly;
            else if (Take(MonthlyRegex, ref rest) is not null) recurrence = RecurrenceType.Monthly;

            TimeSpan? time = null;
            if (Take(TimeRegex, ref rest) is { } timeMatch)
            {
                var minutes = timeMatch.Groups["m"].Success ? int.Parse(timeMatch.Groups["m"].Value) : 0;
                time = new TimeSpan(int.Parse(timeMatch.Groups["h"].Value), minutes, 0);
            }

            DateTime? date = TakeDate(ref rest, today);
            // Example: on a Wednesday "jeden Montag" gives (1 - 3 + 7) % 7 = 5 days ahead; on a
            // Monday it gives 0, today itself.
            if (date is null && recurrence != RecurrenceType.None)
            {
                // A series needs a due date to advance from: its first day from today on.
                date = recurrenceDay is { } day ? today.AddDays(((int)day - (int)today.DayOfWeek + 7) % 7) : today;
            }
            else if (date is null && time is not null)
            {
                // A time alone, as in "Anruf 15:30", means today at that time.
                date = today;
            }

            if (date is { } dueDate)
            {
                // The due date is a day; the time of day goes to the reminder, as the preview shows.
                result.DueDate = dueDate;
                // The reminder is the due day plus the time of day, e.g. "morgen 12:00" gives
                // tomorrow at 12:00.
                if (time is { } t)
                    result.ReminderDateTime = dueDate.Add(t);
            }

            if (recurrence != RecurrenceType.None && result.DueDate is { } start)
            {
                var pattern = new RecurrencePattern { Type = recurrence, StartDate = start };
                // A weekly series without a named day, as from "wöchentlich", repeats on the start
                // date's weekday.
                if (recurrence == RecurrenceType.Weekly)
                    pattern.AddWeekday(recurrenceDay ?? start.DayOfWeek);
                // E.g. a start on the 15th gives DayOfMonth 15.
                if (recurrence == RecurrenceType.Monthly)
                    pattern.DayOfMonth = start.Day;
                result.Recurrence = pattern;
            }

            // Collapses the spaces left by removed matches and trims edge commas and semicolons,
            // so "Müll rausbringen, jeden Montag" becomes "Müll rausbringen".
            result.Title = Regex.Replace(rest, @"\s+", " ").Trim(' ', ',', ';');
            return result;
        }

        /// <summary>
        /// Takes the first date form found: a written date, then heute/morgen/übermorgen, then a
        /// weekday (the next one after today).
        /// </summary>
        private static DateTime? TakeDate(ref string rest, DateTime today)
        {
            // Every written date is tried in turn; an impossible one such as "31.02." is skipped,
            // so a later valid one can still be taken.
            foreach (Match m in DateRegex.Matches(rest))
            {
                var day = int.Parse(m.Groups["d"].Value);
                var month = int.Parse(m.Groups["mo"].Value);
                var year = today.Year;
                if (m.Groups["y"].Success)
                {
                    year = int.Parse(m.Groups["y"].Value);
                    if (year < 100) year += 2000;
                }
                // DaysInMonth uses the resolved year, so "29.02." is accepted only in a leap year.
                if (month is < 1 or > 12 || day < 1 || day > DateTime.DaysInMonth(year, month))
                    continue;
                var date = new DateTime(year, month, day);
                // Without a year a day already past means next year's.
                if (!m.Groups["y"].Success && date < today)
                {
                    // Rolling into next year can make 29.02. invalid again; then this match is
                    // skipped too.
                    if (day > DateTime.DaysInMonth(year + 1, month)) continue;
                    date = new DateTime(year + 1, month, day);
                }
                rest = Remove(rest, m);
                return date;
            }

            if (Take(DayWordRegex, ref rest) is { } dayWord)
            {
                // The default arm covers "übermorgen", the only other word the pattern allows.
                return dayWord.Groups["w"].Value.ToLowerInvariant() switch
                {
                    "heute" => today,
                    "morgen" => today.AddDays(1),
                    _ => today.AddDays(2)
                };
            }

            if (Take(WeekdayRegex, ref rest) is { } weekday)
            {
                // A weekday equal to today counts as next week: on a Monday "Montag" gives (1 - 1
                // + 7) % 7 = 0, turned into 7 days.
                var days = ((int)WeekdayOf(weekday) - (int)today.DayOfWeek + 7) % 7;
                return today.AddDays(days == 0 ? 7 : days);
            }

            return null;
        }

        private static DayOfWeek WeekdayOf(Match m) =>
            (DayOfWeek)Array.IndexOf(WeekdayNames, m.Groups["w"].Value.ToLowerInvariant());

        private static Match? Take(Regex regex, ref string rest)
        {
            var m = regex.Match(rest);
            if (!m.Success) return null;
            rest = Remove(rest, m);
            return m;
        }

        /// <summary>
        /// A space instead of nothing keeps neighbouring words apart, so "Bericht morgen abgeben"
        /// becomes "Bericht   abgeben" before the title cleanup.
        /// </summary>
        private static string Remove(string text, Match m) =>
            text[..m.Index] + " " + text[(m.Index + m.Length)..];
    }
}
