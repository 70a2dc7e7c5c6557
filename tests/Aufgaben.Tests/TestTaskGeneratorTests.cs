/*
 * Checks TestTaskGenerator.Generate in two ways. With a count and a date range, each kind of
 * content appears at least once and follow-ups are linked to their parents. With every Include
 * flag and VaryPriorities turned off, no task has any of that content.
 */
using Aufgaben.Classes;
using Aufgaben.Model;
using Xunit;

namespace Aufgaben.Tests;

public class TestTaskGeneratorTests
{
    [Fact]
    public void GeneratesTheDescribedTasks()
    {
        var tasks = TestTaskGenerator.Generate(new TestTaskOptions { Count = 40, DaysInPast = 3, DaysInFuture = 5 });

        // Count applies to the visible tasks only. Pending follow-ups come in addition to them.
        var visible = tasks.Where(t => !t.IsPendingFollowUp).ToList();
        Assert.Equal(40, visible.Count);
        // Every due date lies between 3 days before today and 5 days after it, both ends included.
        Assert.All(tasks.Where(t => t.DueDate.HasValue),
            t => Assert.InRange(t.DueDate!.Value, DateTime.Today.AddDays(-3), DateTime.Today.AddDays(5)));
        Assert.Contains(visible, t => t.ReminderDate.HasValue);
        Assert.Contains(visible, t => t.RecurrencePattern.Type != RecurrenceType.None);
        Assert.Contains(visible, t => t.HasSteps);
        Assert.Contains(visible, t => t.HasLinks);
        Assert.Contains(visible, t => t.HasNotes);
        Assert.Contains(visible, t => t.HasTags);
        Assert.Contains(visible, t => t.Status == AufgabenStatus.Fertig);
        Assert.Contains(visible, t => t.Priority != 0);
        // Each follow-up is reachable from its parent and waits for it.
        var followUps = tasks.Where(t => t.IsPendingFollowUp).ToList();
        Assert.NotEmpty(followUps);
        // Each follow-up is named by exactly one task through FollowUpTaskId.
        Assert.All(followUps, f => Assert.Single(tasks, t => t.FollowUpTaskId == f.TaskId));
        // Every series can produce its next date.
        Assert.All(visible.Where(t => t.RecurrencePattern.Type != RecurrenceType.None),
            t => Assert.True(t.RecurrencePattern.GetNextOccurrence(t.DueDate!.Value) > DateTime.Today));
    }

    [Fact]
    public void LeavesOutWhatTheOptionsTurnOff()
    {
        var tasks = TestTaskGenerator.Generate(new TestTaskOptions
        {
            Count = 30, IncludeReminders = false, IncludeRecurring = false, IncludeFollowUps = false,
            IncludeSteps = false, IncludeLinks = false, IncludeNotes = false, IncludeTags = false,
            IncludeCompleted = false, VaryPriorities = false
        });

        // With follow-ups off, the list holds exactly Count tasks.
        Assert.Equal(30, tasks.Count);
        Assert.All(tasks, t =>
        {
            Assert.Null(t.ReminderDate);
            Assert.Equal(RecurrenceType.None, t.RecurrencePattern.Type);
            Assert.Null(t.FollowUpTaskId);
            Assert.False(t.HasSteps || t.HasLinks || t.HasNotes || t.HasTags);
            // With IncludeCompleted off every task is open, and with VaryPriorities off every
            // priority is 0.
            Assert.True(t.IsOpen);
            Assert.Equal(0, t.Priority);
        });
    }
}
