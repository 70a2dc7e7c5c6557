/*
 * Five quick filter choices; All is declared first, so it is the default value zero.
 */
namespace Aufgaben.Model;

public enum QuickFilter
{
    All,
    Today,
    Overdue,
    ThisWeek,
    NoDueDate
}
