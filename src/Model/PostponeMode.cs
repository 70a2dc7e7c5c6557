/*
 * Two postpone targets, DueDate and Reminder, with implicit values zero and one.
 */
namespace Aufgaben.Model;

public enum PostponeMode
{
    DueDate,
    Reminder
}
