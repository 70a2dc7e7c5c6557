/*
 * Tracks a set of selected weekdays as seven bindable booleans and converts between them and
 * DayOfWeek values. SelectWeekdays overwrites all seven flags from a list, SelectWeekday turns one
 * day on without touching the others, and Reset clears all of them. GetSelectedDays yields the
 * chosen days back in Monday-to-Sunday order. Every flag setter goes through SetProperty, so each
 * change can reach bindings.
 */
using Aufgaben.Base;
using System;
using System.Collections.Generic;
namespace Aufgaben.Model
{
    /// <summary>
    /// Kapselt, welche Wochentage ausgewählt sind. Enthält boolesche Properties
    /// (Montag, Dienstag, ...), die per SetProperty private Felder aktualisieren.
    /// </summary>
    public class SelectedWeekdays : ViewModelBase
    {
        private bool _dienstag;
        private bool _donnerstag;
        private bool _freitag;
        private bool _mittwoch;
        private bool _montag;
        private bool _samstag;
        private bool _sonntag;

        // -------------
        // Eigenschaften
        // -------------
        public bool Dienstag
        {
            get => _dienstag;
            set => SetProperty(ref _dienstag, value);
        }

        public bool Donnerstag
        {
            get => _donnerstag;
            set => SetProperty(ref _donnerstag, value);
        }

        public bool Freitag
        {
            get => _freitag;
            set => SetProperty(ref _freitag, value);
        }

        /// <summary>
        /// Derived from all seven flags on each read; none of the flag setters in this class name
        /// it in a notification.
        /// </summary>
        public bool IsAnySelected
        {
            get
            {
                return Montag || Dienstag || Mittwoch || Donnerstag || Freitag || Samstag || Sonntag;
            }
        }

        public bool Mittwoch
        {
            get => _mittwoch;
            set => SetProperty(ref _mittwoch, value);
        }

        public bool Montag
        {
            get => _montag;
            set => SetProperty(ref _montag, value);
        }

        public bool Samstag
        {
            get => _samstag;
            set => SetProperty(ref _samstag, value);
        }

        public bool Sonntag
        {
            get => _sonntag;
            set => SetProperty(ref _sonntag, value);
        }

        /// <summary>
        /// Gibt eine Aufzählung der ausgewählten Wochentage als DayOfWeek-Enumerable zurück.
        /// Praktisch, um die Logik in der Aufgabe (TaskItem) kompakt zu halten.
        /// </summary>
        public IEnumerable<DayOfWeek> GetSelectedDays()
        {
            // The order is fixed from Monday to Sunday, whatever order the days were selected in.
            // For example, with Freitag and Montag set, this yields Monday and then Friday.
            // Because this is an iterator, the flags are read only when the result is enumerated,
            // so changes made before enumeration are included.
            if (Montag) yield return DayOfWeek.Monday;
            if (Dienstag) yield return DayOfWeek.Tuesday;
            if (Mittwoch) yield return DayOfWeek.Wednesday;
            if (Donnerstag) yield return DayOfWeek.Thursday;
            if (Freitag) yield return DayOfWeek.Friday;
            if (Samstag) yield return DayOfWeek.Saturday;
            if (Sonntag) yield return DayOfWeek.Sunday;
        }

        /// <summary>
        /// Setzt alle Wochentage auf nicht ausgewählt.
        /// </summary>
        public void Reset()
        {
            // Uses the property setters rather than the fields, so each flag that was true raises
            // its own change notification.
            Montag = false;
            Dienstag = false;
            Mittwoch = false;
            Donnerstag = false;
            Freitag = false;
            Samstag = false;
            Sonntag = false;
        }

        /// <summary>
        /// Ermöglicht das Setzen einzelner Wochentage via DayOfWeek.
        /// </summary>
        public void SelectWeekday(DayOfWeek dayOfWeek)
        {
            // Only ever sets a flag to true. A DayOfWeek value outside the seven named ones
            // matches no case and changes nothing.
            switch (dayOfWeek)
            {
                case DayOfWeek.Monday: Montag = true; break;
                case DayOfWeek.Tuesday: Dienstag = true; break;
                case DayOfWeek.Wednesday: Mittwoch = true; break;
                case DayOfWeek.Thursday: Donnerstag = true; break;
                case DayOfWeek.Friday: Freitag = true; break;
                case DayOfWeek.Saturday: Samstag = true; break;
                case DayOfWeek.Sunday: Sonntag = true; break;
            }
        }

        /// <summary>
        /// Overwrites all seven flags, so days missing from the list are cleared. Duplicates have
        /// no extra effect: for example, Tuesday twice leaves only Dienstag true. A null list
        /// throws on the first Contains call.
        /// </summary>
        public void SelectWeekdays(List<DayOfWeek> recurrencePatternWeekdays)
        {
            Montag = recurrencePatternWeekdays.Contains(DayOfWeek.Monday);
            Dienstag = recurrencePatternWeekdays.Contains(DayOfWeek.Tuesday);
            Mittwoch = recurrencePatternWeekdays.Contains(DayOfWeek.Wednesday);
            Donnerstag = recurrencePatternWeekdays.Contains(DayOfWeek.Thursday);
            Freitag = recurrencePatternWeekdays.Contains(DayOfWeek.Friday);
            Samstag = recurrencePatternWeekdays.Contains(DayOfWeek.Saturday);
            Sonntag = recurrencePatternWeekdays.Contains(DayOfWeek.Sunday);
        }
    }
}
