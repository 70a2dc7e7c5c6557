/*
 * Each test takes a new TaskItem from TasksFactory, changes it through setters and methods, and
 * checks the effects on other properties. A change to one setter can therefore show up here as a
 * failure in another property.
 */
using Aufgaben.Model;
using Xunit;

namespace Aufgaben.Tests;

/// <summary>Rules of TaskItem that postponing, finishing, ticking steps, duplicating and tagging rest on.</summary>
public class TaskRulesTests
{
    [Fact]
    public void Moving_the_due_date_moves_reminder_and_start_and_removing_it_ends_the_recurrence()
    {
        var task = TasksFactory.CreateTaskItem("t");
        task.DueDate = new DateTime(2024, 3, 10, 12, 0, 0);
        task.ReminderDate = new DateTime(2024, 3, 9, 18, 0, 0);
        task.StartDate = new DateTime(2024, 3, 8);
        task.RecurrencePattern.Type = RecurrenceType.Daily;

        // Moving the due date 5 days forward moves the reminder from the 9th at 18:00 to the 14th
        // at 18:00, and the start from the 8th to the 13th.
        task.DueDate = new DateTime(2024, 3, 15, 12, 0, 0);
        Assert.Equal(new DateTime(2024, 3, 14, 18, 0, 0), task.ReminderDate);
        Assert.Equal(new DateTime(2024, 3, 13), task.StartDate);

        // Clearing the due date resets the recurrence type to None.
        task.DueDate = null;
        Assert.Equal(RecurrenceType.None, task.RecurrencePattern.Type);
    }

    [Fact]
    public void Finishing_sets_the_finish_time_once_and_reopening_clears_it()
    {
        var task = TasksFactory.CreateTaskItem("t");
        Assert.Equal(AufgabenStatus.Neu, task.Status);
        task.CompleteTask();
        Assert.True(task.IsDone);
        var finished = task.FinishedAtDate;
        Assert.NotNull(finished);
        // Setting Fertig again keeps the first finish time.
        task.Status = AufgabenStatus.Fertig;
        Assert.Equal(finished, task.FinishedAtDate);

        task.Status = AufgabenStatus.Aktiv;
        Assert.Null(task.FinishedAtDate);
        Assert.True(task.IsOpen);

        // A cancelled task stays cancelled when CompleteTask is called, and it counts as not open.
        task.Status = AufgabenStatus.Abgebrochen;
        task.CompleteTask();
        Assert.Equal(AufgabenStatus.Abgebrochen, task.Status);
        Assert.False(task.IsOpen);
    }

    [Fact]
    public void Ticking_steps_starts_the_task_and_the_last_one_finishes_it()
    {
        var task = TasksFactory.CreateTaskItem("t");
        task.AddStep(new TaskStep { Title = "a" });
        task.AddStep(new TaskStep { Title = "b" });

        // The first tick moves the task from Neu to Aktiv and the progress reads "1/2".
        task.Steps[0].Completed = true;
        Assert.Equal(AufgabenStatus.Aktiv, task.Status);
        Assert.Equal("1/2", task.StepsProgress);
        Assert.True(task.HasOpenSteps);

        // Ticking the last open step completes the task.
        task.Steps[1].Completed = true;
        Assert.True(task.IsDone);
        Assert.False(task.HasOpenSteps);
    }

    [Fact]
    public void Duplicate_is_a_new_open_task_with_its_own_steps_and_tags_stay_unique()
    {
        var task = TasksFactory.CreateTaskItem("t");
        task.AddTag("Büro");
        // " büro " is trimmed and matches "Büro" without regard to case, and a blank tag is
        // ignored, so one tag remains.
        task.AddTag(" büro ");
        task.AddTag(" ");
        task.AddStep(new TaskStep { Title = "s" });
        task.Status = AufgabenStatus.Fertig;

        // Clone gives a new id and status Neu even from a finished task. Its steps are separate
        // objects, so renaming a step in the copy leaves the original unchanged.
        var copy = task.Clone();
        copy.Steps[0].Title = "anders";

        Assert.Equal(["Büro"], task.Tags);
        Assert.NotEqual(task.TaskId, copy.TaskId);
        Assert.Equal(AufgabenStatus.Neu, copy.Status);
        Assert.Equal("s", task.Steps[0].Title);
        Assert.Equal(["Büro"], copy.Tags);
    }
}
