namespace Aufgaben.Classes;

/// <summary>
/// Ausgang der beim Start geprüften Backup-Wiederherstellung.
/// </summary>
public enum BackupRestoreOutcome
{
    NotRequested,
    Restored,
    Failed
}
