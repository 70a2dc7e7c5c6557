using System.ComponentModel;

namespace Aufgaben.Model;

/// <summary>
/// Closed set of list filters; anything that switches over it must handle every value, including
/// NoDueDate.
/// </summary>
public enum QuickFilter
{
    All,
    Today,
    Overdue,
    ThisWeek,
    NoDueDate
}

public enum TaskSortOrder
{
    DueDateThenPriority,
    PriorityThenDueDate,
    TitleAlphabetically,
    CreatedDateNewest
}

public enum TaskGrouping
{
    DueDate,
    Priority,
    Status,
    Tags,
    None
}

public enum PostponeMode
{
    DueDate,
    Reminder
}

public enum PostponeUnit
{
    Tage,
    Arbeitstage,
    Wochen,
    Minuten,
    Stunden
}


/// <summary>
/// Explicit numbers keep stored recurrence values stable; reordering or renumbering members would
/// change what saved tasks mean.
/// </summary>
public enum RecurrenceType
{
    [Description("Keine")]
    None = 0,

    [Description("Täglich")]
    Daily = 1,

    [Description("Wöchentlich")]
    Weekly = 2,

    [Description("Monatlich")]
    Monthly = 3
}

/// <summary>
/// Values start at 1 so First through Fourth equal the occurrence index; Last is 5, not a fifth
/// occurrence.
/// </summary>
public enum WeekDayPositionInMonth
{
    [Description("Ersten")]
    First = 1,

    [Description("Zweiten")]
    Second = 2,

    [Description("Dritten")]
    Third = 3,

    [Description("Vierten")]
    Fourth = 4,

    [Description("Letzten")]
    Last = 5
}
