/*
 * Four recurrence kinds, each with a Description attribute holding its display text; None is value
 * zero and so the enum default.
 */
using System.ComponentModel;

namespace Aufgaben.Model;

public enum RecurrenceType
{
    [Description("Keine")]
    None,

    [Description("Täglich")]
    Daily,

    [Description("Wöchentlich")]
    Weekly,

    [Description("Monatlich")]
    Monthly,
}
