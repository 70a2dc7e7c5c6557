/*
 * Pairs a display string with a TimeSpan; the constructor sets both, and both stay settable
 * afterwards.
 */
using System;

namespace Aufgaben.Model
{
    public class ErinnerungVerschiebenZeitraum
    {
        public ErinnerungVerschiebenZeitraum(string displayName, TimeSpan zeitraum)
        {
            DisplayName = displayName;
            Zeitraum = zeitraum;
        }

        public string DisplayName { get; set; }
        public TimeSpan Zeitraum { get; set; }
    }
}
