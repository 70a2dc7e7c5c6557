/*
 * Four sort orders; DueDateThenPriority is value zero and so the enum default.
 */
namespace Aufgaben.Model;

public enum TaskSortOrder
{
    DueDateThenPriority,
    PriorityThenDueDate,
    TitleAlphabetically,
    CreatedDateNewest
}
