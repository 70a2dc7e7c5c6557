namespace Aufgaben.Classes;

/// <summary>
/// Ergebnis des Imports der alten tasks.xml: Anzahl übernommener Aufgaben und Hinweise auf
/// Verluste.
/// </summary>
public class OldAppImportResult
{
    public int ImportedCount { get; set; }

    public List<string> Warnings { get; } = new();
}
