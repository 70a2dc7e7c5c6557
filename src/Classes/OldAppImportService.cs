/*
 * Reads a legacy XML task list with XmlSerializer into the standalone Old* classes below, then
 * turns each top-level task into a TaskItem and adds it to the given repository. Import drives the
 * flow: it deserializes the file, returns an empty result when nothing was read, and calls MapTask
 * for each task. MapTask fills fields, links, steps and tags, and hands recurrence to
 * MapRecurrence and its helpers. One OldAppImportResult is passed through all mapping methods so
 * each can add warnings for approximated or dropped data, while Import counts the tasks it added.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using Aufgaben.Model;

namespace Aufgaben.Classes
{
    public class OldAppImportService
    {
        /// <summary>
        /// Resolves to a fixed subfolder chain under the current user's roaming application-data
        /// folder, ending in tasks.xml.
        /// </summary>
        public static string DefaultTasksFilePath => System.IO.Path.Combine(
            System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData),
            "Calravex", "Aufgaben", "tasks.xml");

        /// <summary>
        /// Errors from File.OpenRead or Deserialize propagate to the caller before anything is
        /// added. If repository.Add throws partway through, tasks added before it stay in the
        /// repository and the result object is never returned.
        /// </summary>
        public OldAppImportResult Import(string filePath, ITaskRepository repository)
        {
            var result = new OldAppImportResult();

            var serializer = new XmlSerializer(typeof(OldTaskList));
            OldTaskList oldList;
            using (var fs = System.IO.File.OpenRead(filePath))
            {
                oldList = (OldTaskList)serializer.Deserialize(fs);
            }

            // A file whose root holds no Task elements yields a result with ImportedCount 0 and no
            // warnings.
            if (oldList == null || oldList.Tasks == null) return result;

            // Only top-level tasks become TaskItems; their SubTasks are flattened into steps
            // inside MapTask.
            foreach (OldTask oldTask in oldList.Tasks)
            {
                TaskItem item = MapTask(oldTask, result);
                repository.Add(item);
                // Incremented only after Add returns, so the count matches the items handed to the
                // repository.
                result.ImportedCount++;
            }

            return result;
        }

        #region Mapping

        private static TaskItem MapTask(OldTask old, OldAppImportResult result)
        {
            // Null strings become "" and CreatedDate is the import time. Prio maps 0 to -1, 2 and
            // 3 to themselves, and everything else, such as 1 or 7, to 0. FinishedAtDate is kept
            // only for done tasks whose date is past year 1, the year of default(DateTime) when
            // the element is absent.
            var task = new TaskItem
            {
                Title = old.Title ?? "",
                Notes = old.Details ?? "",
                CreatedDate = System.DateTimeOffset.Now,
                Status = old.Done ? AufgabenStatus.Fertig : AufgabenStatus.Aktiv,
                FinishedAtDate = (old.Done && old.FinishedAtDate.Year > 1) ? (System.DateTime?)old.FinishedAtDate : null,
                Priority = old.Prio switch
                {
                    0 => -1,
                    2 => 2,
                    3 => 3,
                    _ => 0
                },
                DeleteTaskOnFinish = old.DeleteFinishedTasks
            };

            // Year 1 is treated as "no due date", so DueDate keeps whatever default TaskItem gives
            // it.
            if (old.DueDate.Year > 1) task.DueDate = old.DueDate;

            // The task-level AlertEnabled gates the reminder. A snoozed time is only taken when a
            // reminder was set.
            if (old.AlertEnabled && old.Alert != null && old.Alert.AlertTime.Year > 1)
            {
                task.ReminderDate = old.Alert.AlertTime;
                if (old.Alert.AlertIsSnoozed && old.Alert.SnoozedAlert.Year > 1)
                    task.MovedReminder = old.Alert.SnoozedAlert;
            }

            // The ?? guards cover lists set to null; the property initializers only cover a
            // missing element.
            foreach (OldLink link in old.Links ?? new List<OldLink>())
            {
                task.AddLink(new Link { DisplayName = link.Title ?? "", LinkTarget = link.URI ?? "" });
            }

            foreach (OldTaskStep step in old.TaskSteps ?? new List<OldTaskStep>())
            {
                task.AddStep(new TaskStep { Title = step.Title ?? "", Completed = step.IsDone });
            }

            // Each subtask becomes one step with its title and done flag. Its own SubTasks are not
            // imported; a warning names both titles instead.
            foreach (OldTask sub in old.SubTasks ?? new List<OldTask>())
            {
                task.AddStep(new TaskStep { Title = sub.Title ?? "", Completed = sub.Done });
                if (sub.SubTasks?.Count > 0)
                {
                    result.Warnings.Add($"Unter-Aufgaben von \"{sub.Title}\" (SubTask von \"{old.Title}\") sind zu tief verschachtelt und wurden nicht importiert.");
                }
            }

            // Every imported item gets the "Importiert" tag, plus the old category when it has
            // non-whitespace text.
            task.AddTag("Importiert");
            if (!string.IsNullOrWhiteSpace(old.Cathegory))
                task.AddTag(old.Cathegory);

            if (old.RecurrenceData != null)
            {
                MapRecurrence(old, task, result);
            }

            return task;
        }

        /// <summary>
        /// Changes task.RecurrencePattern in place. Math.Max(1, …) turns an interval of 0 or less
        /// into 1.
        /// </summary>
        private static void MapRecurrence(OldTask old, TaskItem task, OldAppImportResult result)
        {
            OldRecurrence rec = old.RecurrenceData;
            RecurrencePattern pattern = task.RecurrencePattern;

            switch (rec.RecurrenceType)
            {
                case "RecurrenceDaily":
                    pattern.Type = RecurrenceType.Daily;
                    pattern.Interval = System.Math.Max(1, rec.RecurrenceInterval);
                    break;

                // Work-day recurrence becomes weekly Monday to Friday with interval 1, ignoring
                // RecurrenceInterval.
                case "RecurrenceWorkDay":
                    pattern.Type = RecurrenceType.Weekly;
                    pattern.Interval = 1;
                    pattern.Weekdays = new List<System.DayOfWeek> {
                        System.DayOfWeek.Monday, System.DayOfWeek.Tuesday,
                        System.DayOfWeek.Wednesday, System.DayOfWeek.Thursday,
                        System.DayOfWeek.Friday
                    };
                    break;

                case "RecurrenceWeekly":
                    pattern.Type = RecurrenceType.Weekly;
                    pattern.Interval = System.Math.Max(1, rec.RecurrenceInterval);
                    pattern.Weekdays = ParseWeekDays(rec.WeekDays);
                    // With no parseable weekdays, the due date's weekday is used; a due date on a
                    // Wednesday gives [Wednesday]. With no due date either, the list stays empty.
                    if (pattern.Weekdays.Count == 0 && old.DueDate.Year > 1)
                        pattern.Weekdays = new List<System.DayOfWeek> { old.DueDate.DayOfWeek };
                    break;

                case "RecurrenceMonthly1":
                    pattern.Type = RecurrenceType.Monthly;
                    pattern.Interval = System.Math.Max(1, rec.RecurrenceInterval);
                    // DayInMonth is copied unchecked.
                    pattern.DayOfMonth = rec.DayInMonth;
                    pattern.SpecialMonthlyPattern = false;
                    break;

                case "RecurrenceMonthly2":
                    pattern.Type = RecurrenceType.Monthly;
                    pattern.Interval = System.Math.Max(1, rec.RecurrenceInterval);
                    pattern.SpecialMonthlyPattern = true;
                    pattern.WeekDayPositionInMonth = MapPosition(rec.NthSpecialDayInMonth, old.Title, result);
                    pattern.WeekdaysInMonth = MapSpecialDay(rec.SpecialRecurrenceDay);
                    break;

                case "RecurrenceYearly":
                    // No equivalent: import as monthly approximation
                    pattern.Type = RecurrenceType.Monthly;
                    // Yearly becomes monthly every 12 × interval months; interval 2 gives 24. The
                    // day comes from the due date, or 1 without one.
                    pattern.Interval = 12 * System.Math.Max(1, rec.RecurrenceInterval);
                    pattern.DayOfMonth = old.DueDate.Year > 1 ? old.DueDate.Day : 1;
                    pattern.SpecialMonthlyPattern = false;
                    result.Warnings.Add($"\"{old.Title}\": Jährliche Wiederholung wurde als monatlich (Intervall {pattern.Interval}) importiert.");
                    break;

                // Also reached for a null RecurrenceType; the pattern is left as the task had it.
                default:
                    result.Warnings.Add($"\"{old.Title}\": Unbekannter Wiederholungstyp '{rec.RecurrenceType}' — Wiederholung wurde nicht importiert.");
                    break;
            }
        }

        /// <summary>
        /// Names that Enum.TryParse rejects are skipped without a warning; ["Monday", "Funday"]
        /// gives [Monday]. A null list gives an empty list.
        /// </summary>
        private static List<System.DayOfWeek> ParseWeekDays(List<string> days)
        {
            var list = new List<System.DayOfWeek>();
            if (days == null) return list;
            foreach (string d in days)
            {
                if (System.Enum.TryParse(d, out System.DayOfWeek day))
                    list.Add(day);
            }
            return list;
        }

        /// <summary>
        /// The old value is zero-based: 0 to 3 give First to Fourth. Every other value gives Last,
        /// but only 4 adds a warning.
        /// </summary>
        private static WeekDayPositionInMonth MapPosition(int nth, string taskTitle, OldAppImportResult result)
        {
            if (nth == 4)
                result.Warnings.Add($"\"{taskTitle}\": Wiederholung \"vorletzter Tag im Monat\" wird nicht unterstützt und wurde als \"Letzter\" importiert.");

            switch (nth)
            {
                case 0: return WeekDayPositionInMonth.First;
                case 1: return WeekDayPositionInMonth.Second;
                case 2: return WeekDayPositionInMonth.Third;
                case 3: return WeekDayPositionInMonth.Fourth;
                default: return WeekDayPositionInMonth.Last;
            }
        }

        /// <summary>
        /// Matching is exact and case-sensitive; null or unknown text falls back to Monday without
        /// a warning.
        /// </summary>
        private static MonthlyWeekdaySelection MapSpecialDay(string specialDay)
        {
            switch (specialDay)
            {
                case "Workday": return MonthlyWeekdaySelection.Workday;
                case "WeekendDay": return MonthlyWeekdaySelection.WeekendDay;
                case "Monday": return MonthlyWeekdaySelection.Monday;
                case "Tuesday": return MonthlyWeekdaySelection.Tuesday;
                case "Wednesday": return MonthlyWeekdaySelection.Wednesday;
                case "Thursday": return MonthlyWeekdaySelection.Thursday;
                case "Friday": return MonthlyWeekdaySelection.Friday;
                case "Saturday": return MonthlyWeekdaySelection.Saturday;
                case "Sunday": return MonthlyWeekdaySelection.Sunday;
                default: return MonthlyWeekdaySelection.Monday;
            }
        }

        #endregion
    }

    #region Old (v1) XML model

    /// <remarks>
    /// Standalone model for deserializing the legacy <c>tasks.xml</c>.
    /// Independent of the current domain model: enum-like properties
    /// (RecurrenceType, SpecialRecurrenceDay) stay plain strings so unknown
    /// values deserialize cleanly.
    /// </remarks>
    [XmlRoot("ArrayOfTask")]
    public class OldTaskList
    {
        /// <summary>
        /// Task elements sit directly under the ArrayOfTask root, with no wrapper element.
        /// </summary>
        [XmlElement("Task")]
        public List<OldTask> Tasks { get; set; } = new List<OldTask>();
    }

    public class OldTask
    {
        public int TaskID { get; set; }
        public string Title { get; set; }
        public string Details { get; set; }
        public string Cathegory { get; set; }
        public System.DateTime DueDate { get; set; }
        public System.DateTime FinishedAtDate { get; set; }
        public bool Done { get; set; }
        public int Prio { get; set; }
        /// <summary>
        /// This flag, not OldAlertData.AlertEnabled, decides in MapTask whether a reminder is
        /// imported.
        /// </summary>
        public bool AlertEnabled { get; set; }
        public bool DeleteFinishedTasks { get; set; }
        public OldAlertData Alert { get; set; }
        public OldRecurrence RecurrenceData { get; set; }

        [XmlArray("Links"), XmlArrayItem("Link")]
        public List<OldLink> Links { get; set; } = new List<OldLink>();

        [XmlArray("TaskSteps"), XmlArrayItem("TaskStep")]
        public List<OldTaskStep> TaskSteps { get; set; } = new List<OldTaskStep>();

        /// <summary>
        /// Subtasks reuse OldTask, so any nesting depth deserializes, but MapTask reads only one
        /// level.
        /// </summary>
        [XmlArray("SubTasks"), XmlArrayItem("Task")]
        public List<OldTask> SubTasks { get; set; } = new List<OldTask>();
    }

    public class OldAlertData
    {
        public System.DateTime AlertTime { get; set; }
        public bool AlertEnabled { get; set; }
        public System.DateTime SnoozedAlert { get; set; }
        public bool AlertIsSnoozed { get; set; }
    }

    public class OldLink
    {
        public string Title { get; set; }
        public string URI { get; set; }
    }

    public class OldTaskStep
    {
        public string Title { get; set; }
        public bool IsDone { get; set; }
    }

    public class OldRecurrence
    {
        public string RecurrenceType { get; set; }
        /// <summary>
        /// The initializer supplies 1 when the element is absent; a present element overwrites it.
        /// </summary>
        public int RecurrenceInterval { get; set; } = 1;

        /// <summary>
        /// Kept as strings so unknown day names still deserialize; ParseWeekDays filters them
        /// later.
        /// </summary>
        [XmlArray("WeekDays"), XmlArrayItem("DayOfWeek")]
        public List<string> WeekDays { get; set; } = new List<string>();

        public string SpecialRecurrenceDay { get; set; }
        public int DayInMonth { get; set; }
        public int NthSpecialDayInMonth { get; set; }
    }

    #endregion
}
