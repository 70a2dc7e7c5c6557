/*
 * Checks RecurrencePattern.GetNextOccurrence for daily, weekly, monthly-by-day and
 * monthly-by-position rules. It also checks that patterns which cannot produce a next date throw.
 * Each case fixes the pattern's Today through the helper, so results depend only on the given
 * dates and not on the clock.
 */
using Aufgaben.Model;
using Xunit;

namespace Aufgaben.Tests;

public class RecurrenceTests
{
    /// <summary>
    /// Today is set on the pattern before each call, and the result depends on it. The daily case
    /// shows that the result must lie after Today.
    /// </summary>
    private static DateTime Next(RecurrencePattern pattern, DateTime from, DateTime today)
    {
        pattern.Today = today;
        return pattern.GetNextOccurrence(from, isTest: true);
    }

    [Fact]
    public void Daily_steps_by_interval_past_today()
    {
        var pattern = new RecurrencePattern { Type = RecurrenceType.Daily, Interval = 3 };
        // Starting on the 1st in steps of 3 gives the 4th and then the 7th. The 4th is not after
        // today (the 5th), so the 7th is returned.
        Assert.Equal(new DateTime(2024, 5, 7), Next(pattern, new DateTime(2024, 5, 1), new DateTime(2024, 5, 5)));
    }

    [Fact]
    public void Weekly_on_days_skips_the_weeks_between()
    {
        // Every 2 weeks on Monday and Wednesday, from Monday 1 January 2024: Wednesday 3rd, then Monday 15th.
        var pattern = new RecurrencePattern { Type = RecurrenceType.Weekly, Interval = 2, Weekdays = [DayOfWeek.Monday, DayOfWeek.Wednesday] };
        // Only Today differs between the two calls. With Today on the start Monday, the Wednesday
        // of that week is still ahead. With Today on that Wednesday, the next result skips the
        // week between.
        Assert.Equal(new DateTime(2024, 1, 3), Next(pattern, new DateTime(2024, 1, 1), new DateTime(2024, 1, 1)));
        Assert.Equal(new DateTime(2024, 1, 15), Next(pattern, new DateTime(2024, 1, 1), new DateTime(2024, 1, 3)));

        var single = new RecurrencePattern { Type = RecurrenceType.Weekly, Interval = 2, Weekdays = [DayOfWeek.Monday] };
        // With a single weekday, the whole 2-week interval is stepped: from the 1st to the 15th.
        Assert.Equal(new DateTime(2024, 1, 15), Next(single, new DateTime(2024, 1, 1), new DateTime(2024, 1, 1)));
    }

    [Fact]
    public void Monthly_by_day_keeps_the_day_after_a_short_month()
    {
        var pattern = new RecurrencePattern { Type = RecurrenceType.Monthly, Interval = 1, DayOfMonth = 31 };
        // Day 31 in February falls back to the month's last day, the 29th. Asking again from the
        // 31st with Today on the 29th gives 31 March, so the wanted day returns after the short
        // month.
        Assert.Equal(new DateTime(2024, 2, 29), Next(pattern, new DateTime(2024, 1, 31), new DateTime(2024, 1, 31)));
        Assert.Equal(new DateTime(2024, 3, 31), Next(pattern, new DateTime(2024, 1, 31), new DateTime(2024, 2, 29)));
    }

    [Fact]
    public void Monthly_by_weekday_position()
    {
        var secondWednesday = new RecurrencePattern
        {
            Type = RecurrenceType.Monthly, Interval = 1, SpecialMonthlyPattern = true,
            WeekDayPositionInMonth = WeekDayPositionInMonth.Second, WeekdaysInMonth = MonthlyWeekdaySelection.Wednesday
        };
        // From the second Wednesday of January (the 10th), the next one is the second Wednesday of
        // February, the 14th.
        Assert.Equal(new DateTime(2024, 2, 14), Next(secondWednesday, new DateTime(2024, 1, 10), new DateTime(2024, 1, 10)));

        var lastWorkday = new RecurrencePattern
        {
            Type = RecurrenceType.Monthly, Interval = 1, SpecialMonthlyPattern = true,
            WeekDayPositionInMonth = WeekDayPositionInMonth.Last, WeekdaysInMonth = MonthlyWeekdaySelection.Workday
        };
        // The last workday of June is Friday the 28th, because the 29th and 30th are a weekend.
        Assert.Equal(new DateTime(2024, 6, 28), Next(lastWorkday, new DateTime(2024, 5, 31), new DateTime(2024, 5, 31)));

        var firstWeekendDay = new RecurrencePattern
        {
            Type = RecurrenceType.Monthly, Interval = 2, SpecialMonthlyPattern = true,
            WeekDayPositionInMonth = WeekDayPositionInMonth.First, WeekdaysInMonth = MonthlyWeekdaySelection.WeekendDay
        };
        // Interval 2 skips February. In March the first weekend day is Saturday the 2nd.
        Assert.Equal(new DateTime(2024, 3, 2), Next(firstWeekendDay, new DateTime(2024, 1, 6), new DateTime(2024, 1, 6)));
    }

    [Fact]
    public void Patterns_that_cannot_advance_throw()
    {
        // A default pattern with no type, and a weekly pattern with no weekdays, both throw
        // InvalidOperationException.
        Assert.Throws<InvalidOperationException>(() => Next(new RecurrencePattern(), new DateTime(2024, 1, 1), new DateTime(2024, 1, 1)));
        Assert.Throws<InvalidOperationException>(() =>
            Next(new RecurrencePattern { Type = RecurrenceType.Weekly }, new DateTime(2024, 1, 1), new DateTime(2024, 1, 1)));
    }
}
