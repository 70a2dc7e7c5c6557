/*
 * Checks ErrorReportSanitizer's masking and length caps and DateHelper's postpone offsets,
 * working-day stepping and end-of-week date on fixed inputs.
 */
using Aufgaben.Classes;
using Aufgaben.Model;
using Xunit;

namespace Aufgaben.Tests;

public class HelperTests
{
    [Fact]
    public void Error_report_text_loses_user_names_addresses_and_secrets()
    {
        var text = ErrorReportSanitizer.SanitizeAll(
            @"at C:\Users\Erika\AppData\x.cs from erika@example.org password: geheim123 token=abc&x=1");

        // The user folder name, the mail address and the values after "password:" and "token="
        // become placeholders, while the text after "&" stays as it was.
        Assert.Equal(@"at C:\Users\<user>\AppData\x.cs from <email> password:<masked> token=<masked>&x=1", text);
        Assert.Equal("", ErrorReportSanitizer.SanitizeAll(null));
        // Report text is cut to 8,000 characters and a marker is appended; for user comments the
        // cap is 1,000.
        Assert.Equal(new string('a', 8_000) + "\n[… abgeschnitten]", ErrorReportSanitizer.SanitizeAll(new string('a', 9_000)));
        Assert.Equal(1_000 + "\n[… abgeschnitten]".Length, ErrorReportSanitizer.SanitizeUserComment(new string('b', 1_001)).Length);
    }

    [Fact]
    public void Postpone_offsets_and_working_days()
    {
        Assert.Equal(TimeSpan.FromDays(14), DateHelper.GetPostponeOffset(2, PostponeUnit.Wochen));
        Assert.Equal(TimeSpan.FromMinutes(90), DateHelper.GetPostponeOffset(90, PostponeUnit.Minuten));
        Assert.Throws<ArgumentOutOfRangeException>(() => DateHelper.GetPostponeOffset(1, PostponeUnit.Arbeitstage));

        var friday = new DateTime(2024, 1, 5, 9, 30, 0);
        // From a Friday, one working day skips the weekend to Monday and five reach the next
        // Friday, and the time of day is kept.
        Assert.Equal(new DateTime(2024, 1, 8, 9, 30, 0), DateHelper.AddWorkingDays(friday, 1));
        Assert.Equal(new DateTime(2024, 1, 12, 9, 30, 0), DateHelper.AddWorkingDays(friday, 5));
        Assert.Equal(friday, DateHelper.AddWorkingDays(friday, 0));

        // Both a Monday afternoon and that week's Sunday give Sunday at midnight.
        Assert.Equal(new DateTime(2024, 1, 7), DateHelper.EndOfWeek(new DateTime(2024, 1, 1, 15, 0, 0)));
        Assert.Equal(new DateTime(2024, 1, 7), DateHelper.EndOfWeek(new DateTime(2024, 1, 7)));
    }
}
