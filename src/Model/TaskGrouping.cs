/*
 * Five grouping choices; None is declared last, so the default value zero is DueDate.
 */
namespace Aufgaben.Model;

public enum TaskGrouping
{
    DueDate,
    Priority,
    Status,
    Tags,
    None
}
