/*
 * Holds the settings for generating test tasks: how many tasks, over how many days in the past and
 * future, whether existing tasks are deleted first, and which features to include. The defaults
 * are 50 tasks, 14 past and 30 future days, with every option enabled.
 */
namespace Aufgaben.Model
{
    // Options for the test data generator.
    public class TestTaskOptions
    {
        public int Count { get; set; } = 50;
        public int DaysInPast { get; set; } = 14;
        public int DaysInFuture { get; set; } = 30;

        public bool DeleteExisting { get; set; } = true;

        public bool IncludeReminders { get; set; } = true;
        public bool IncludeRecurring { get; set; } = true;
        public bool IncludeFollowUps { get; set; } = true;
        public bool IncludeSteps { get; set; } = true;
        public bool IncludeLinks { get; set; } = true;
        public bool IncludeNotes { get; set; } = true;
        public bool IncludeTags { get; set; } = true;
        public bool IncludeCompleted { get; set; } = true;
        public bool VaryPriorities { get; set; } = true;
    }
}
