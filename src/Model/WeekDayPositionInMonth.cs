/*
 * Weekday positions within a month, numbered explicitly from 1 to 5, each with a Description
 * display text; zero matches no member, so a default value of this enum is undefined.
 */
using System.ComponentModel;

namespace Aufgaben.Model;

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
