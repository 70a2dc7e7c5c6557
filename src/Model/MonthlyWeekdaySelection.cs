using System.ComponentModel;

namespace Aufgaben.Model;

/// <summary>
/// Der Tag für "am n-ten ... des Monats": Monday..Sunday equal the DayOfWeek values
/// (RecurrencePattern compares them as numbers), plus any workday or any weekend day.
/// </summary>
public enum MonthlyWeekdaySelection
{
    [Description("Sonntag")]
    Sunday = DayOfWeek.Sunday,

    [Description("Montag")]
    Monday = DayOfWeek.Monday,

    [Description("Dienstag")]
    Tuesday = DayOfWeek.Tuesday,

    [Description("Mittwoch")]
    Wednesday = DayOfWeek.Wednesday,

    [Description("Donnerstag")]
    Thursday = DayOfWeek.Thursday,

    [Description("Freitag")]
    Friday = DayOfWeek.Friday,

    [Description("Samstag")]
    Saturday = DayOfWeek.Saturday,

    [Description("Arbeitstag")]
    Workday,

    [Description("Wochenend-Tag")]
    WeekendDay
}
