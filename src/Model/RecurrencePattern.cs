using Aufgaben.Base;
using Aufgaben.Converters;
using System;
using System.Collections.Generic;
using System.Linq;
using LiteDB;
namespace Aufgaben.Model
{
    /// <summary>
    /// ViewModel zur Darstellung eines Wiederholungsmusters.
    /// Enthält Eigenschaften, um wiederkehrende Aufgaben zu definieren (z. B. täglich, wöchentlich, monatlich).
    /// </summary>
    public class RecurrencePattern : ViewModelBase
    {
        private int _dayOfMonth;
        private RecurrenceType _type;
        /// <summary>
        /// Lookup for the weekday summary; every DayOfWeek value must be present or the summary
        /// throws.
        /// </summary>
        private readonly Dictionary<DayOfWeek, string> _dayOfWeekAbbreviations = new()
        {
            {DayOfWeek.Monday, "Mo"},
            {DayOfWeek.Tuesday, "Di"},
            {DayOfWeek.Wednesday, "Mi"},
            {DayOfWeek.Thursday, "Do"},
            {DayOfWeek.Friday, "Fr"},
            {DayOfWeek.Saturday, "Sa"},
            {DayOfWeek.Sunday, "So"}
        };
        /// <summary>
        /// Starts at 1; 0 would stop daily steps from advancing and make the search loop forever.
        /// </summary>
        private int _interval = 1;

        public WeekDayPositionInMonth WeekDayPositionInMonth { get; set; } = WeekDayPositionInMonth.First;
        public MonthlyWeekdaySelection WeekdaysInMonth { get; set; } = MonthlyWeekdaySelection.Monday;
        public List<DayOfWeek> Weekdays { get; set; } = new List<DayOfWeek>();

        /// <summary>
        /// Standardkonstruktor.
        /// </summary>
        public RecurrencePattern() { }

        /// <summary>
        /// Tag im Monat, an dem die Aufgabe wiederkehrt (für monatliches Muster).
        /// </summary>
        public int DayOfMonth
        {
            get => _dayOfMonth;
            set => SetProperty(ref _dayOfMonth, value);
        }

        public bool SpecialMonthlyPattern { get; set; }

        /// <summary>
        /// Intervall, in dem die Wiederholung stattfindet (z. B. alle 2 Wochen).
        /// </summary>
        public int Interval
        {
            get => _interval;
            set => SetProperty(ref _interval, value);
        }

        /// <summary>
        /// Das Startdatum der Wiederholung.
        /// </summary>
        public DateTime StartDate { get; set; }

        /// <summary>
        /// Das aktuelle Datum (normalerweise das heutige Datum) wird als Referenz verwendet.
        /// Dieses Datum wird nicht gespeichert (kein BsonProperty).
        /// </summary>
        [BsonIgnore]
        public DateTime Today { get; set; }

        /// <summary>
        /// Art der Wiederholung (täglich, wöchentlich, monatlich oder keine Wiederholung).
        /// </summary>
        public RecurrenceType Type
        {
            get => _type;
            set => SetProperty(ref _type, value);
        }

        /// <summary>
        /// Advances one step from the given date; None returns the input unchanged, which would not
        /// end the loop in GetNextOccurrence.
        /// </summary>
        private DateTime GetNextOccurrenceInternal(DateTime nextOccurrence)
        {
            return Type switch
            {
                RecurrenceType.Daily => nextOccurrence.AddDays(Interval),
                RecurrenceType.Weekly => NextWeeklyOccurrence(nextOccurrence),
                RecurrenceType.Monthly => NextMonthlyOccurrence(nextOccurrence),
                _ => nextOccurrence // Falls RecurrenceType.None oder ein unbekannter Wert vorliegt
            };
        }

        /// <summary>
        /// Liefert eine Zeichenkette, die alle ausgewählten Wochentage enthält.
        /// </summary>
        private string GetTagesKuerzel()
        {
            if (Weekdays.Count == 0)
            {
                return "";
            }

            var kuerzel = Weekdays.Select(day => _dayOfWeekAbbreviations[day]);
            return string.Join(", ", kuerzel);
        }

        private DateTime NextMonthlyOccurrence(DateTime nextOccurrence)
        {
            // Adding months clamps to the month end: 31 January plus one month gives 28 or 29
            // February.
            DateTime next = nextOccurrence.AddMonths(Interval);

            if (SpecialMonthlyPattern)
            {
                // Beispiel: "zweiter Mittwoch jedes 3. Monat"
                return GetNthWeekdayOfMonth(next.Year, next.Month, WeekDayPositionInMonth, WeekdaysInMonth);
            }
            else
            {
                // Einfache Lösung: gleicher Tag des Monats, ggf. Monatslänge beachten
                if (DayOfMonth == 0 || next.Day == DayOfMonth)
                {
                    return next;
                }

                int daysInMonth = DateTime.DaysInMonth(next.Year, next.Month);
                // Restores the wanted day after an earlier clamp: from 28 February with DayOfMonth
                // 31 one month on gives 31 March; for 31 in April this gives 30.
                int safeDay = daysInMonth < DayOfMonth ? daysInMonth : DayOfMonth;

                return new DateTime(next.Year, next.Month, safeDay);
            }
        }

        /// <summary>
        /// Finds the nth matching day in a month; the position's numeric value is the n counted to.
        /// </summary>
        private static DateTime GetNthWeekdayOfMonth(int year, int month, WeekDayPositionInMonth position, MonthlyWeekdaySelection selection)
        {
            // Closure for matching days
            Func<DayOfWeek, bool> isSelectedDay = selection switch
            {
                MonthlyWeekdaySelection.Workday => d => d is >= DayOfWeek.Monday and <= DayOfWeek.Friday,
                MonthlyWeekdaySelection.WeekendDay => d => d is DayOfWeek.Saturday or DayOfWeek.Sunday,
                _ => d => (int)d == (int)selection
            };

            if (position == WeekDayPositionInMonth.Last)
            {
                var last = new DateTime(year, month, DateTime.DaysInMonth(year, month));
                // Walk backwards from month end until the day-of-week matches the selection
                while (!isSelectedDay(last.DayOfWeek))
                    last = last.AddDays(-1);

                return last;
            }
            else
            {
                // Start at the first day of the month.
                DateTime cursor = new DateTime(year, month, 1);
                int matchCount = 0;

                while (true)
                {
                    // If the cursor's day-of-week matches the target, we have a match.
                    if (isSelectedDay(cursor.DayOfWeek))
                    {
                        matchCount++;
                        // Each month has at least four of every weekday, so positions 1 to 4
                        // always end the loop.
                        if (matchCount == (int)position) return cursor;
                    }

                    // Move to the next day.
                    cursor = cursor.AddDays(1);
                }
            }
        }

        /// <summary>
        /// Berechnet den nächsten Wiederholungstermin bezogen auf das aktuelle nextOccurrence-Datum.
        /// </summary>
        private DateTime NextWeeklyOccurrence(DateTime nextOccurrence)
        {
            // A weekly pattern without weekdays has no next date and would otherwise loop forever.
            if (Weekdays.IsEmpty())
            {
                throw new InvalidOperationException("No weekdays selected for weekly recurrence.");
            }

            if (Weekdays.Count == 1)
            {
                // With one weekday that matches the current date, jump whole intervals: every 2
                // weeks from a Monday gives the Monday 14 days later.
                if (Weekdays[0].Equals(nextOccurrence.DayOfWeek))
                {
                    return nextOccurrence.AddDays((Interval * 7));
                }
            }

            DateTime candidate = nextOccurrence.AddDays(1);
            do
            {
                if (Weekdays.Contains(candidate.DayOfWeek))
                {
                    return candidate;
                }

                candidate = candidate.AddDays(1);
                // Crossing into Monday skips the intervening weeks: with Interval 3, two whole
                // weeks are added, so each run of dates covers one week in three.
                if (candidate.DayOfWeek == DayOfWeek.Monday)
                {
                    // Interval 1 adds nothing here.
                    candidate = candidate.AddDays((Interval - 1) * 7);
                }
            }
            while (!Weekdays.Contains(candidate.DayOfWeek));

            return candidate;
        }

        #region === Methoden ===

        /// <summary>
        /// Fügt einen Wochentag zur Liste der Wiederholungstage hinzu, falls er noch nicht vorhanden ist.
        /// </summary>
        public void AddWeekday(DayOfWeek day)
        {
            if (!Weekdays.Contains(day))
            {
                Weekdays.Add(day);
            }
        }

        /// <summary>
        /// Erstellt und gibt eine Kopie dieser RecurrencePattern-Instanz zurück.
        /// </summary>
        public RecurrencePattern Clone()
        {
            // Neues Objekt anlegen
            RecurrencePattern clone = new()
            {
                DayOfMonth = this.DayOfMonth,
                Interval = this.Interval,
                Type = this.Type,
                StartDate = this.StartDate,
                Today = this.Today,
            };

            // Wochentage kopieren
            clone.Weekdays.AddRange(this.Weekdays);
            clone.SpecialMonthlyPattern = this.SpecialMonthlyPattern;
            clone.WeekDayPositionInMonth = this.WeekDayPositionInMonth;
            clone.WeekdaysInMonth = this.WeekdaysInMonth;

            return clone;
        }

        /// <summary>
        /// Liefert den nächsten Wiederholungstermin basierend auf dem als Referenz übergebenen Datum "fromDate".
        /// Unterstützt jetzt monatliche sowie normale (nicht-monatliche) Wiederholungsmuster.
        /// </summary>
        /// <param name="fromDate">Das Basis-Datum (z.B. StartDate oder ein anderes Datum).</param>
        public DateTime GetNextOccurrence(DateTime fromDate, bool isTest = false)
        {
            if (!isTest)
            {
                // Outside tests the reference date is today, or fromDate if that lies in the
                // future, so the result is always after both.
                Today = DateTime.Today;

                if (Today < fromDate)
                {
                    Today = fromDate;
                }
            }

            // Checked before the loop because None would never advance the date.
            if (Type == RecurrenceType.None)
            {
                throw new InvalidOperationException("Recurrence type is not set.");
            }

            DateTime nextOccurrence = fromDate;
            // Steps until strictly after Today: a daily task starting 1 May with Today 3 May
            // yields 4 May.
            while (nextOccurrence <= Today)
            {
                nextOccurrence = GetNextOccurrenceInternal(nextOccurrence);
            }

            return nextOccurrence;
        }

        /// <summary>
        /// Erstellt eine gut lesbare Zeichenkette des Wiederholungsmusters.
        /// </summary>
        public override string ToString()
        {
            return Type switch
            {
                RecurrenceType.None => "Keine Wiederholung",
                RecurrenceType.Daily => $"Alle {Interval} Tage",
                RecurrenceType.Weekly => $"Alle {Interval} Wochen {GetTagesKuerzel()}",
                RecurrenceType.Monthly => SpecialMonthlyPattern
                    ? $"Alle {Interval} Monate, jeden {GetPositionName(WeekDayPositionInMonth)} {GetWeekdayDescription(this.WeekdaysInMonth)}"
                    : $"Alle {Interval} Monate am {DayOfMonth}.",
                _ => "Unbekannte Wiederholung"
            };
        }

        private static string GetPositionName(WeekDayPositionInMonth position)
        {
            return position switch
            {
                WeekDayPositionInMonth.First => "ersten",
                WeekDayPositionInMonth.Second => "zweiten",
                WeekDayPositionInMonth.Third => "dritten",
                WeekDayPositionInMonth.Fourth => "vierten",
                WeekDayPositionInMonth.Last => "letzten",
                _ => "ersten"
            };
        }

        private static string GetWeekdayDescription(MonthlyWeekdaySelection selection)
        {
            return selection switch
            {
                MonthlyWeekdaySelection.Monday => "Montag",
                MonthlyWeekdaySelection.Tuesday => "Dienstag",
                MonthlyWeekdaySelection.Wednesday => "Mittwoch",
                MonthlyWeekdaySelection.Thursday => "Donnerstag",
                MonthlyWeekdaySelection.Friday => "Freitag",
                MonthlyWeekdaySelection.Saturday => "Samstag",
                MonthlyWeekdaySelection.Sunday => "Sonntag",
                MonthlyWeekdaySelection.Workday => "Arbeitstag",
                MonthlyWeekdaySelection.WeekendDay => "Wochenend-Tag",
                _ => selection.ToString()
            };
        }

        #endregion === Methoden ===
    }
}
