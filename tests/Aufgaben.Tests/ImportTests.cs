/*
 * Imports an XML task list written by an older app into a new LiteDB file, then reopens the file
 * and checks how each old field was mapped and which unsupported parts produced warnings. A second
 * test checks that a file with a different root element is rejected and that nothing is stored.
 */
using Aufgaben.Classes;
using Aufgaben.Model;
using Xunit;

namespace Aufgaben.Tests;

public class ImportTests
{
    /// <summary>
    /// Four tasks, each aimed at one mapping: a finished task with alert, link, step, nested
    /// subtasks and a two-yearly recurrence; an open task with a monthly position rule; a weekly
    /// task with interval 0; and a task with an unknown recurrence type.
    /// </summary>
    private const string OldTasksXml = """
        <?xml version="1.0" encoding="utf-8"?>
        <ArrayOfTask>
          <Task>
            <Title>Erledigt</Title><Details>Notiz</Details><Cathegory>Haus</Cathegory>
            <DueDate>2023-05-10T00:00:00</DueDate><FinishedAtDate>2023-05-09T17:00:00</FinishedAtDate>
            <Done>true</Done><Prio>3</Prio><AlertEnabled>true</AlertEnabled>
            <Alert><AlertTime>2023-05-09T08:00:00</AlertTime><AlertIsSnoozed>true</AlertIsSnoozed><SnoozedAlert>2023-05-09T09:00:00</SnoozedAlert></Alert>
            <Links><Link><Title>Shop</Title><URI>https://shop.example</URI></Link></Links>
            <TaskSteps><TaskStep><Title>Messen</Title><IsDone>true</IsDone></TaskStep></TaskSteps>
            <SubTasks><Task><Title>Unter</Title><Done>false</Done><SubTasks><Task><Title>Zu tief</Title></Task></SubTasks></Task></SubTasks>
            <RecurrenceData><RecurrenceType>RecurrenceYearly</RecurrenceType><RecurrenceInterval>2</RecurrenceInterval></RecurrenceData>
          </Task>
          <Task>
            <Title>Offen</Title><Done>false</Done><Prio>0</Prio>
            <RecurrenceData><RecurrenceType>RecurrenceMonthly2</RecurrenceType><NthSpecialDayInMonth>4</NthSpecialDayInMonth><SpecialRecurrenceDay>Workday</SpecialRecurrenceDay></RecurrenceData>
          </Task>
          <Task>
            <Title>Woche</Title><DueDate>2024-01-03T00:00:00</DueDate>
            <RecurrenceData><RecurrenceType>RecurrenceWeekly</RecurrenceType><RecurrenceInterval>0</RecurrenceInterval></RecurrenceData>
          </Task>
          <Task>
            <Title>Seltsam</Title>
            <RecurrenceData><RecurrenceType>RecurrenceHourly</RecurrenceType></RecurrenceData>
          </Task>
        </ArrayOfTask>
        """;

    [Fact]
    public void Old_tasks_xml_is_imported_with_warnings()
    {
        using var dir = new TempDir();
        var file = dir.File("tasks.xml");
        File.WriteAllText(file, OldTasksXml);
        OldAppImportResult result;
        // The target is closed before the same file is opened again below, so the checks read a
        // fresh repository instance.
        using (var target = new LiteDbTaskRepository(dir.File("Tasks.db")))
            result = new OldAppImportService().Import(file, target);

        Assert.Equal(4, result.ImportedCount);
        // Exactly one warning each is expected: the subtask nested one level too deep, the yearly
        // interval turned into 24 months, the position rule changed, and the unknown
        // RecurrenceHourly type.
        Assert.Equal(4, result.Warnings.Count);
        Assert.Contains(result.Warnings, w => w.Contains("Unter") && w.Contains("verschachtelt"));
        Assert.Contains(result.Warnings, w => w.Contains("Erledigt") && w.Contains("Intervall 24"));
        Assert.Contains(result.Warnings, w => w.Contains("Offen") && w.Contains("vorletzter"));
        Assert.Contains(result.Warnings, w => w.Contains("RecurrenceHourly"));

        using var repo = new LiteDbTaskRepository(dir.File("Tasks.db"));
        var tasks = repo.GetAll().ToDictionary(t => t.Title);
        var done = tasks["Erledigt"];
        Assert.Equal(AufgabenStatus.Fertig, done.Status);
        Assert.Equal(new DateTime(2023, 5, 9, 17, 0, 0), done.FinishedAtDate);
        Assert.Equal(3, done.Priority);
        // The snoozed alert time becomes MovedReminder, not the first alert time.
        Assert.Equal(new DateTime(2023, 5, 9, 9, 0, 0), done.MovedReminder);
        // The imported task is tagged "Importiert" ahead of its old category.
        Assert.Equal(["Importiert", "Haus"], done.Tags);
        // The old step and the first-level subtask both become steps, in that order. The deeper
        // subtask is not kept as a step.
        Assert.Equal(["Messen", "Unter"], done.Steps.Select(s => s.Title));
        // Every 2 years becomes every 24 months, on day 10, which is the day of the old due date.
        Assert.Equal((RecurrenceType.Monthly, 24, 10), (done.RecurrencePattern.Type, done.RecurrencePattern.Interval, done.RecurrencePattern.DayOfMonth));

        var open = tasks["Offen"];
        Assert.Equal(AufgabenStatus.Aktiv, open.Status);
        // An old priority of 0 becomes -1, while 3 stays 3.
        Assert.Equal(-1, open.Priority);
        Assert.Null(open.DueDate);
        // The position rule ends up as Last with Workday, which matches the "vorletzter" warning
        // above.
        Assert.Equal((WeekDayPositionInMonth.Last, MonthlyWeekdaySelection.Workday),
            (open.RecurrencePattern.WeekDayPositionInMonth, open.RecurrencePattern.WeekdaysInMonth));

        var weekly = tasks["Woche"].RecurrencePattern;
        // Interval 0 is raised to 1, and the Wednesday of the due date becomes the only weekday.
        Assert.Equal((1, DayOfWeek.Wednesday), (weekly.Interval, Assert.Single(weekly.Weekdays)));
        // The unknown type leaves the task without recurrence; it is still imported and counted.
        Assert.Equal(RecurrenceType.None, tasks["Seltsam"].RecurrencePattern.Type);
    }

    [Fact]
    public void A_file_that_is_no_task_list_throws_and_imports_nothing()
    {
        using var dir = new TempDir();
        var file = dir.File("tasks.xml");
        File.WriteAllText(file, "<Einstellungen/>");
        using var repo = new LiteDbTaskRepository(dir.File("Tasks.db"));

        // Any InvalidOperationException, including subtypes, is accepted. The repository must stay
        // empty afterwards.
        Assert.ThrowsAny<InvalidOperationException>(() => new OldAppImportService().Import(file, repo));
        Assert.Empty(repo.GetAll());
    }
}
