namespace Aufgaben.Model;

/// <summary>
/// Bearbeitungsstand einer Aufgabe. Neu is zero, so a new task starts as Neu; grouping by status
/// sorts in this order.
/// </summary>
public enum AufgabenStatus
{
    Neu,
    Aktiv,
    Pausiert,
    Fertig,
    Abgebrochen
}
