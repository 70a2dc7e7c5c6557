/*
 * Holds a task grouping mode together with a group name as a plain record.
 */
namespace Aufgaben.Model
{
    public class CollapsedGroup
    {
        public TaskGrouping Grouping { get; set; }
        public string GroupName { get; set; } = string.Empty;
    }
}
