namespace Aufgaben.Model;

/// <summary>
/// Liest und speichert die einzige Settings-Instanz (LiteDbSettingsRepository).
/// </summary>
public interface ISettingsRepository
{
    Settings Load();

    void Save(Settings settings);
}
