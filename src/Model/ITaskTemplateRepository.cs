namespace Aufgaben.Model;

/// <summary>
/// Speicher der Aufgabenvorlagen (LiteDbTaskRepository, in der Aufgaben-Datenbank).
/// </summary>
public interface ITaskTemplateRepository
{
    void AddTemplate(TaskTemplate template);

    bool DeleteTemplate(TaskTemplate template);

    IEnumerable<TaskTemplate> GetAllTemplates();

    bool UpdateTemplate(TaskTemplate template);
}
