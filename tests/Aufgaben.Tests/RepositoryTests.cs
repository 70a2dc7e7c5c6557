/*
 * Runs LiteDbTaskRepository and LiteDbSettingsRepository against database files in a temporary
 * folder. Most steps close the repository and open a new one on the same file, so each check reads
 * what the file holds rather than objects kept in memory. Calls go both through the classes and
 * through ITaskRepository, ISettingsRepository and ITaskTemplateRepository, so both sets of
 * members are used. The tests cover a full task round trip, update, delete with its event,
 * refusals for tasks never stored, the Add-before-GetAll listing, a single settings record, and
 * task templates.
 */
using Aufgaben.Model;
using Xunit;

namespace Aufgaben.Tests;

public class RepositoryTests
{
    [Fact]
    public void Task_survives_reload_update_and_delete()
    {
        using var dir = new TempDir();
        var db = dir.File("Tasks.db");
        // The task gets every kind of content that must survive a reload: status, three dates, a
        // completed and an open step, a link, a tag and a weekly pattern with two weekdays.
        var task = TasksFactory.CreateTaskItem("Steuer");
        task.Status = AufgabenStatus.Aktiv;
        task.DueDate = new DateTime(2024, 3, 10, 12, 0, 0);
        task.StartDate = new DateTime(2024, 3, 1);
        task.ReminderDate = new DateTime(2024, 3, 9, 18, 0, 0);
        task.AddStep(new TaskStep { Title = "Belege", Completed = true });
        task.AddStep(new TaskStep { Title = "Abgeben" });
        task.AddLink(new Link { DisplayName = "Portal", LinkTarget = "https://example.org" });
        task.AddTag("Büro");
        task.RecurrencePattern.Type = RecurrenceType.Weekly;
        task.RecurrencePattern.Interval = 2;
        task.RecurrencePattern.Weekdays = [DayOfWeek.Monday, DayOfWeek.Wednesday];

        // Each using block disposes its repository before the next block opens the same file.
        using (var repo = new LiteDbTaskRepository(db))
            ((ITaskRepository)repo).Add(task);

        using (var repo = new LiteDbTaskRepository(db))
        {
            // The reloaded task is compared field by field, including the order of the steps and
            // of the weekdays.
            var loaded = Assert.Single(((ITaskRepository)repo).GetAll());
            Assert.Equal(task.TaskId, loaded.TaskId);
            Assert.Equal(AufgabenStatus.Aktiv, loaded.Status);
            Assert.Equal(task.DueDate, loaded.DueDate);
            Assert.Equal(task.StartDate, loaded.StartDate);
            Assert.Equal(task.ReminderDate, loaded.ReminderDate);
            Assert.Equal(["Belege", "Abgeben"], loaded.Steps.Select(s => s.Title));
            Assert.True(loaded.Steps[0].Completed);
            Assert.Equal("https://example.org", Assert.Single(loaded.Links).LinkTarget);
            Assert.Equal(["Büro"], loaded.Tags);
            Assert.Equal(RecurrenceType.Weekly, loaded.RecurrencePattern.Type);
            Assert.Equal(2, loaded.RecurrencePattern.Interval);
            Assert.Equal([DayOfWeek.Monday, DayOfWeek.Wednesday], loaded.RecurrencePattern.Weekdays);

            loaded.Title = "Steuer 2024";
            loaded.Status = AufgabenStatus.Fertig;
            // Update returns true for a task that is stored.
            Assert.True(repo.Update(loaded));
        }

        using (var repo = new LiteDbTaskRepository(db))
        {
            var loaded = Assert.Single(repo.GetAll());
            Assert.Equal("Steuer 2024", loaded.Title);
            Assert.Equal(AufgabenStatus.Fertig, loaded.Status);
            // Setting the status to Fertig filled FinishedAtDate, and the saved file kept that
            // value.
            Assert.NotNull(loaded.FinishedAtDate);

            TaskItem? deleted = null;
            repo.TaskDeleted += (_, t) => deleted = t;
            Assert.True(repo.Delete(loaded));
            // TaskDeleted passes on the same instance that was given to Delete.
            Assert.Same(loaded, deleted);
        }

        // A fourth opening confirms that the delete reached the file.
        using (var repo = new LiteDbTaskRepository(db))
            Assert.Empty(repo.GetAll());
    }

    [Fact]
    public void Unknown_tasks_are_neither_updated_nor_deleted()
    {
        using var dir = new TempDir();
        using var repo = new LiteDbTaskRepository(dir.File("Tasks.db"));
        var stranger = TasksFactory.CreateTaskItem("nie gespeichert");
        var raised = false;
        repo.TaskDeleted += (_, _) => raised = true;

        // A task that was never added makes Update and Delete return false. Delete(null) also
        // returns false instead of throwing, and TaskDeleted is never raised.
        Assert.False(repo.Update(stranger));
        Assert.False(repo.Delete(stranger));
        Assert.False(repo.Delete(null!));
        Assert.False(raised);
    }

    [Fact]
    public void Task_added_before_the_first_GetAll_is_listed_once()
    {
        using var dir = new TempDir();
        using var repo = new LiteDbTaskRepository(dir.File("Tasks.db"));
        var task = TasksFactory.CreateTaskItem("Einkauf");
        repo.Add(task);

        // A task added before the first GetAll is listed once, as the very instance that was
        // added, and not with a second copy read back from the file.
        Assert.Same(task, Assert.Single(repo.GetAll()));
    }

    [Fact]
    public void Settings_are_saved_and_loaded()
    {
        using var dir = new TempDir();
        var db = dir.File("Settings.db");
        using (var repo = new LiteDbSettingsRepository(db))
        {
            var settings = repo.Load();
            // On a new settings file, Load returns settings with IsFirstStart set.
            Assert.True(settings.IsFirstStart);
            settings.IsFirstStart = false;
            settings.ShowExitConfirmation = false;
            settings.Grouping = TaskGrouping.Tags;
            settings.IgnoredUpdateVersion = "2.0";
            settings.CollapsedGroups = [new CollapsedGroup { Grouping = TaskGrouping.Tags, GroupName = "Büro" }];
            repo.Save(settings);
            // Saving twice keeps a single settings record; after reopening, its Id is 1.
            repo.Save(settings);
        }

        using (var repo = new LiteDbSettingsRepository(db))
        {
            var settings = ((ISettingsRepository)repo).Load();
            Assert.Equal(1, settings.Id);
            Assert.False(settings.IsFirstStart);
            Assert.False(settings.ShowExitConfirmation);
            Assert.Equal(TaskGrouping.Tags, settings.Grouping);
            Assert.Equal("2.0", settings.IgnoredUpdateVersion);
            // The collapsed group list is saved as part of the settings record.
            Assert.Equal("Büro", Assert.Single(settings.CollapsedGroups).GroupName);
        }
    }

    [Fact]
    public void Templates_are_stored_renamed_and_deleted_and_create_independent_tasks()
    {
        using var dir = new TempDir();
        var db = dir.File("Tasks.db");
        var source = TasksFactory.CreateTaskItem("Monatsabschluss");
        source.Priority = 2;
        source.AddTag("Büro");
        source.AddStep(new TaskStep { Title = "Kasse", Completed = true });
        source.AddLink(new Link { DisplayName = "Bank", LinkTarget = "https://bank.example" });

        using (var repo = new LiteDbTaskRepository(db))
            ((ITaskTemplateRepository)repo).AddTemplate(TaskTemplate.FromTask(source, "  Abschluss "));

        using (var repo = new LiteDbTaskRepository(db))
        {
            ITaskTemplateRepository templates = repo;
            var template = Assert.Single(templates.GetAllTemplates());
            Assert.Equal("Abschluss", template.Name);

            // CreateTask gives a task with a new id and copies title, priority, tags and links.
            // Steps are copied as not completed, even though the source step was ticked.
            var created = template.CreateTask();
            Assert.NotEqual(source.TaskId, created.TaskId);
            Assert.Equal(("Monatsabschluss", 2), (created.Title, created.Priority));
            Assert.Equal(["Büro"], created.Tags);
            Assert.False(Assert.Single(created.Steps).Completed);
            Assert.Equal("https://bank.example", Assert.Single(created.Links).LinkTarget);

            template.Name = "Abschluss neu";
            // UpdateTemplate and DeleteTemplate return true for a stored template, and
            // GetAllTemplates reflects each change at once.
            Assert.True(templates.UpdateTemplate(template));
            Assert.Equal("Abschluss neu", Assert.Single(templates.GetAllTemplates()).Name);
            Assert.True(templates.DeleteTemplate(template));
            Assert.Empty(templates.GetAllTemplates());
        }
    }
}
