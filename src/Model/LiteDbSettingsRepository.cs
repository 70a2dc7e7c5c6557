using System;
using LiteDB;

namespace Aufgaben.Model;

/// <summary>
/// Repository für Settings, das ausschließlich in LiteDB persistiert.
/// Die Collection heißt "settings". Es gibt immer nur genau einen Datensatz,
/// der über die Id = 1 adressiert wird.
/// </summary>
public class LiteDbSettingsRepository : ISettingsRepository, IDisposable
{
    private const string CollectionName = "settings";

    private readonly LiteDatabase _db;
    private readonly ILiteCollection<Settings> _col;

    /// <summary>
    /// Öffnet (oder erstellt) die LiteDB-Datenbank unter dem angegebenen Pfad.
    /// </summary>
    public LiteDbSettingsRepository(string dbPath = "Settings.db")
    {
        // Opens the file in exclusive mode, unlike the task database.
        _db = new LiteDatabase(dbPath);
        _col = _db.GetCollection<Settings>(CollectionName);
    }

    /// <summary>
    /// Lädt die einzige Settings-Instanz aus der Datenbank.
    /// Wenn noch keine Instanz existiert, wird eine neue angelegt
    /// und mit (1) Id in der DB gespeichert.
    /// </summary>
    public Settings Load()
    {
        // per Id = 1 suchen
        var settings = _col.FindById(1);

        if (settings == null)
        {
            // Noch keine Settings vorhanden -> neue erstellen
            settings = new Settings();
            // Stores the defaults right away so the next start finds the same record.
            _col.Upsert(settings);
        }

        return settings;
    }

    /// <summary>
    /// Speichert (über Upsert) die übergebene Settings-Instanz
    /// in LiteDB unter der Id = 1.
    /// </summary>
    public void Save(Settings settings)
    {
        // Upsert inserts or replaces by the settings' own Id, so saving a new instance creates no
        // duplicate only if it carries Id 1.
        _col.Upsert(settings);
    }

    public void Dispose()
    {
        _db.Dispose();
    }
}
