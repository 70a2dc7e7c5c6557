using System;
using System.IO;

namespace Aufgaben.Classes;

/// <summary>
/// Erzeugt und speichert anonyme Installations-ID (GUID),
/// eine stabile, nichtidentifizierende Kennung pro Installation.
/// </summary>
public static class InstallationIdHelper
{
    // AppData\Roaming\PSST!\Aufgaben\installation.id
    private static string? _cached;

    /// <summary>
    /// Computed once per process from the roaming AppData folder.
    /// </summary>
    private static string FilePath { get; } = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "PSST!", "Aufgaben",
        "installation.id");

    /// <summary>
    /// Gibt die Installations-ID zurück (als 32-stelliger Hex-String).
    /// Datei wird beim ersten Aufruf angelegt.
    /// </summary>
    public static string GetOrCreate()
    {
        // Cached for the process lifetime, so the file is read at most once even after a failed
        // write.
        if (_cached is not null)
            return _cached;

        try
        {
            if (File.Exists(FilePath))
            {
                var stored = File.ReadAllText(FilePath).Trim();
                // Content that is not a 32-digit hex GUID is ignored and overwritten with a new
                // ID.
                if (Guid.TryParseExact(stored, "N", out _))
                {
                    _cached = stored;
                    return _cached;
                }
            }

            var id = Guid.NewGuid().ToString("N");
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
            File.WriteAllText(FilePath, id);
            _cached = id;
        }
        catch
        {
            // Im Fehlerfall mit einer transienten ID fortfahren
            _cached ??= Guid.NewGuid().ToString("N");
        }

        return _cached;
    }
}
