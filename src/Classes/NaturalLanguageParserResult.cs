using Aufgaben.Model;
using System;
using System.Collections.Generic;

namespace Aufgaben.Classes
{
    // Ergebnis des NaturalLanguageParsers
    public class NaturalLanguageParserResult
    {
        /// <summary>
        /// Der bereinigte Titel ohne Datum, Uhrzeit und Tags .z. B. "Präsentation"
        /// </summary>
        public string Title { get; set; } = "";

        /// <summary>
        /// Fälligkeitsdatum, falls erkannt .z. B. "morgen 12:00"
        /// </summary>
        public DateTime? DueDate { get; set; }

        /// <summary>
        /// Erinnerungszeitpunkt, z. B. "morgen 11:00"
        /// </summary>
        public DateTime? ReminderDateTime { get; set; }

        /// <summary>
        /// Erkannte Tags (alle mit #)
        /// </summary>
        public List<string> Tags { get; set; } = new List<string>();

        /// <summary>
        /// Wenn wiederholend, z. B. "jeden Montag", "täglich"
        /// </summary>
        public RecurrencePattern? Recurrence { get; set; }

        /// <summary>
        /// Hilfspropert: true, wenn überhaupt ein Datum oder eine Uhrzeit erkannt wurde
        /// </summary>
        public bool HasParsedDateOrTime =>
            DueDate.HasValue || ReminderDateTime.HasValue || Recurrence != null;
    }
}
