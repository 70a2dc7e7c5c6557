namespace Aufgaben.Classes;

/// <summary>
/// Ergebnis des Datenbank-Austauschs (Backup einspielen oder ins Programm einspielen).
/// </summary>
public sealed record BackupRestoreResult(
    BackupRestoreOutcome Outcome,
    string? SafetyCopyPath = null,
    string? ErrorMessage = null);
