namespace Aufgaben.Model;

/// <summary>
/// Der Tag für "am n-ten ... des Monats": Monday..Sunday equal the DayOfWeek values
/// (RecurrencePattern compares them as numbers), plus any workday or any weekend day.
/// </summary>
public enum MonthlyWeekdaySelection
{
    Sunday = DayOfWeek.Sunday,
    Monday = DayOfWeek.Monday,
    Tuesday = DayOfWeek.Tuesday,
    Wednesday = DayOfWeek.Wednesday,
    Thursday = DayOfWeek.Thursday,
    Friday = DayOfWeek.Friday,
    Saturday = DayOfWeek.Saturday,
    Workday,
    WeekendDay
}
