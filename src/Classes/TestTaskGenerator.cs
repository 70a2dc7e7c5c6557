/*
 * Creates Count test tasks in one pass; the index i chooses each task's features through fixed
 * remainders, so the same options give the same feature spread while dates and priorities vary
 * randomly. A completed task gets neither a recurrence nor a follow-up.
 */
using Aufgaben.Model;
using System;
using System.Collections.Generic;

namespace Aufgaben.Classes
{
    /// <summary>
    /// Builds the test tasks (Ctrl+Shift+T) that <see cref="TestTaskOptions"/> describes: Count
    /// visible tasks due between DaysInPast days ago and DaysInFuture days ahead, each feature
    /// spread over some of them. Pending follow-ups come on top of Count and follow their parent
    /// in the list.
    /// </summary>
    public static class TestTaskGenerator
    {
        private static readonly string[] Titles =
        [
            "Angebot prüfen", "Bericht schreiben", "Kunden anrufen", "Rechnung bezahlen", "Meeting vorbereiten",
            "Unterlagen sortieren", "Präsentation erstellen", "Reise buchen", "Vertrag lesen", "Einkauf erledigen"
        ];

        private static readonly string[] TagPool = ["Arbeit", "Privat", "Dringend", "Projekt", "Haushalt"];

        public static List<TaskItem> Generate(TestTaskOptions options)
        {
            var random = new Random();
            // Negative ranges are clamped to 0, which keeps the bounds passed to random.Next in
            // valid order.
            var daysInPast = Math.Max(0, options.DaysInPast);
            var daysInFuture = Math.Max(0, options.DaysInFuture);
            var tasks = new List<TaskItem>();

            for (var i = 0; i < options.Count; i++)
            {
                // Titles repeat every ten tasks; the number i + 1 keeps each one unique, e.g. i =
                // 12 gives "Test: Kunden anrufen 13".
                var task = TasksFactory.CreateTaskItem($"Test: {Titles[i % Titles.Length]} {i + 1}");
                task.CreatedDate = DateTimeOffset.Now.AddDays(-random.Next(0, daysInPast + 1));
                // Every fifth task has no due date, so the "ohne Fälligkeit" filter has content.
                if (i % 5 != 4)
                    task.DueDate = DateTime.Today.AddDays(random.Next(-daysInPast, daysInFuture + 1));

                // random.Next(-3, 4) yields -3 to 3, as its upper bound is exclusive.
                task.Priority = options.VaryPriorities ? random.Next(-3, 4) : 0;

                // Reminders go only to tasks with a due date, at a whole hour from 8 to 17 on that
                // day.
                if (options.IncludeReminders && task.DueDate is { } due && i % 3 == 0)
                    task.ReminderDate = due.AddHours(random.Next(8, 18));

                if (options.IncludeNotes && i % 2 == 0)
                    task.Notes = $"Notiz zu Testaufgabe {i + 1}.";

                // Tag pattern: i = 0 gets "Arbeit" and "Dringend", i = 1 gets "Privat", i = 2 gets
                // none.
                if (options.IncludeTags && i % 3 != 2)
                {
                    task.AddTag(TagPool[i % TagPool.Length]);
                    if (i % 4 == 0) task.AddTag(TagPool[(i + 2) % TagPool.Length]);
                }

                if (options.IncludeSteps && i % 4 == 1)
                {
                    for (var s = 1; s <= 3; s++)
                        task.AddStep(new TaskStep { Title = $"Schritt {s}" });
                }

                if (options.IncludeLinks && i % 6 == 2)
                    task.AddLink(new Link { DisplayName = "Beispiel", LinkTarget = $"https://example.com/aufgabe/{i + 1}" });

                // i % 7 == 3 marks tasks 4, 11, 18 and so on as completed; it is decided here
                // because recurrence and follow-ups skip completed tasks.
                var completed = options.IncludeCompleted && i % 7 == 3;
                if (options.IncludeRecurring && !completed && task.DueDate is { } start && i % 8 == 0)
                {
                    var pattern = new RecurrencePattern { StartDate = start };
                    // Recurring tasks cycle through the kinds: i = 0 daily, i = 8 weekly, i = 16
                    // monthly.
                    switch (i / 8 % 3)
                    {
                        case 0:
                            pattern.Type = RecurrenceType.Daily;
                            break;
                        case 1:
                            pattern.Type = RecurrenceType.Weekly;
                            pattern.AddWeekday(start.DayOfWeek);
                            break;
                        default:
                            pattern.Type = RecurrenceType.Monthly;
                            pattern.DayOfMonth = start.Day;
                            break;
                    }
                    task.RecurrencePattern = pattern;
                }

                if (completed)
                    task.CompleteTask();

                tasks.Add(task);

                // i % 5 == 1 picks tasks 2, 7, 12 and so on; these never have i % 5 == 4, so every
                // parent has a due date.
                if (options.IncludeFollowUps && !completed && i % 5 == 1)
                {
                    // Same shape as TaskListViewModel.AddFollowUpForTask: hidden until the parent is done.
                    var followUp = TasksFactory.CreateTaskItem($"{task.Title} Folgeaufgabe");
                    followUp.IsPendingFollowUp = true;
                    followUp.IsFollowUpTask = true;
                    followUp.FollowUpOffsetValue = 1;
                    followUp.FollowUpOffsetUnit = FollowUpOffsetUnit.Tage;
                    followUp.FollowUpHasDueDate = true;
                    // Only the parent stores the link, through FollowUpTaskId.
                    task.FollowUpTaskId = followUp.TaskId;
                    tasks.Add(followUp);
                }
            }

            return tasks;
        }
    }
}
