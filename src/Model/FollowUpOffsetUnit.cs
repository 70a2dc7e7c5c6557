namespace Aufgaben.Model;

/// <summary>
/// Einheit des Abstands einer Folgeaufgabe zur Erledigung ihrer Vorgängerin.
/// </summary>
public enum FollowUpOffsetUnit
{
    Minuten,
    Stunden,
    Tage,
    Wochen
}
