namespace Aufgaben.Model;

/// <summary>
/// Speicher der Aufgaben (LiteDbTaskRepository).
/// </summary>
public interface ITaskRepository
{
    string DatabasePath { get; }

    event EventHandler<TaskItem>? TaskDeleted;

    void Add(TaskItem item);

    void AddRange(IEnumerable<TaskItem> items);

    bool Delete(TaskItem item);

    void DeleteAll();

    IEnumerable<TaskItem> GetAll();

    bool Update(TaskItem item);
}
