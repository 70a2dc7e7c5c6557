/*
 * Checks how NaturalLanguageParser.Parse splits German input into a title, due date, reminder
 * time, recurrence and tags, with every expected value computed from DateTime.Today so the tests
 * run on any day. The last theory checks that words, numbers and '#' signs that only look like
 * keywords, dates or tags stay in the title untouched.
 */
using Aufgaben.Classes;
using Aufgaben.Model;
using Xunit;

namespace Aufgaben.Tests;

public class NaturalLanguageParserTests
{
    /// <summary>
    /// Gives the next date with the given weekday. When today is already that weekday, it gives
    /// today if todayCounts is true and today plus 7 days otherwise.
    /// </summary>
    private static DateTime Next(DayOfWeek day, bool todayCounts)
    {
        // Adding 7 before "% 7" keeps the result in 0..6 when the target comes earlier in the
        // week: for Monday (1) seen from Wednesday (3), (1 - 3 + 7) % 7 = 5.
        var days = ((int)day - (int)DateTime.Today.DayOfWeek + 7) % 7;
        return DateTime.Today.AddDays(days == 0 && !todayCounts ? 7 : days);
    }

    [Theory]
    [InlineData("Präsentation morgen 12:00", "Präsentation", 1, "12:00")]
    [InlineData("Arzt übermorgen um 9:30 Uhr", "Arzt", 2, "09:30")]
    [InlineData("Steuer bis heute", "Steuer", 0, null)]
    [InlineData("Anruf 14 Uhr", "Anruf", 0, "14:00")]
    public void DayWordsAndTimes(string text, string title, int days, string? time)
    {
        var result = NaturalLanguageParser.Parse(text);

        Assert.Equal(title, result.Title);
        Assert.Equal(DateTime.Today.AddDays(days), result.DueDate);
        // A time sets the reminder on the due day at that time. Without a time, as in "bis heute",
        // the reminder stays null.
        Assert.Equal(time is null ? null : DateTime.Today.AddDays(days).Add(TimeSpan.Parse(time)), result.ReminderDateTime);
    }

    [Fact]
    public void DatesAndWeekdays()
    {
        var dated = NaturalLanguageParser.Parse("Abgabe am 15.03.2030 10:15");
        Assert.Equal(("Abgabe", new DateTime(2030, 3, 15), new DateTime(2030, 3, 15, 10, 15, 0)),
            (dated.Title, dated.DueDate, dated.ReminderDateTime));

        // Without a year a day already past is next year's.
        var yesterday = DateTime.Today.AddDays(-1);
        // For example, on the first of January yesterday formats as "31.12.", and the expected due
        // date is 31 December of the current year.
        Assert.Equal(yesterday.AddYears(1), NaturalLanguageParser.Parse($"Jahrestag {yesterday:d.M.}").DueDate);

        var weekday = NaturalLanguageParser.Parse("Meeting am Freitag");
        // todayCounts is false here, so on a Friday "am Freitag" is expected to mean a week later.
        Assert.Equal(("Meeting", Next(DayOfWeek.Friday, todayCounts: false)), (weekday.Title, weekday.DueDate));
    }

    [Fact]
    public void Recurrences()
    {
        var daily = NaturalLanguageParser.Parse("Sport täglich 7:00");
        Assert.Equal(("Sport", RecurrenceType.Daily, DateTime.Today, DateTime.Today.AddHours(7)),
            (daily.Title, daily.Recurrence?.Type, daily.DueDate, daily.ReminderDateTime));

        var weekly = NaturalLanguageParser.Parse("Müll rausbringen jeden Montag");
        // "jeden Montag" may fall on today, unlike "am Freitag" above.
        Assert.Equal(("Müll rausbringen", RecurrenceType.Weekly, Next(DayOfWeek.Monday, todayCounts: true)),
            (weekly.Title, weekly.Recurrence?.Type, weekly.DueDate));
        Assert.Equal([DayOfWeek.Monday], weekly.Recurrence!.Weekdays);
        // The next occurrence after the first due date is exactly one week later.
        Assert.Equal(weekly.DueDate!.Value.AddDays(7), weekly.Recurrence.GetNextOccurrence(weekly.DueDate.Value));

        var monthly = NaturalLanguageParser.Parse("Miete monatlich");
        // "monatlich" takes today's day of the month as the day.
        Assert.Equal((RecurrenceType.Monthly, DateTime.Today.Day), (monthly.Recurrence?.Type, monthly.Recurrence?.DayOfMonth));
    }

    [Fact]
    public void Tags()
    {
        var result = NaturalLanguageParser.Parse("Einkaufen #privat morgen #Dringend #privat");
        Assert.Equal(("Einkaufen", DateTime.Today.AddDays(1)), (result.Title, result.DueDate));
        // Tags are found anywhere in the text and lose their '#'. The second "#privat" is dropped,
        // and the order of first appearance is kept.
        Assert.Equal(["privat", "Dringend"], result.Tags);

        var tagOnly = NaturalLanguageParser.Parse("Idee #projekt");
        // A tag alone does not count as a parsed date or time.
        Assert.False(tagOnly.HasParsedDateOrTime);
        Assert.Equal(["projekt"], tagOnly.Tags);
    }

    [Theory]
    [InlineData("Morgenrunde vorbereiten")]
    [InlineData("Montagsmeeting planen")]
    [InlineData("C# lernen")]
    [InlineData("Version 1.2.3 prüfen")]
    [InlineData("Raum 31.02. buchen")]
    [InlineData("Jeder 3. Kunde")]
    public void LeavesOtherTextAlone(string text)
    {
        // Each input holds a day word inside a longer word, a '#' that does not start a tag,
        // dotted numbers, an impossible date or a numbered word, and none of these may be parsed.
        var result = NaturalLanguageParser.Parse(text);

        Assert.Equal(text, result.Title);
        Assert.False(result.HasParsedDateOrTime);
        Assert.Empty(result.Tags);
    }
}
