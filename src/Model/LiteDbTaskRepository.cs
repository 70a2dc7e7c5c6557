using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using LiteDB;

namespace Aufgaben.Model;

/// <summary>
/// Repository für Aufgaben, das ausschließlich in LiteDB persistiert.
/// Diese Klasse übernimmt sämtliche Datenbankoperationen (CRUD) für TaskItem-Objekte,
/// indem sie eine LiteDB-Collection mit dem Namen "tasks" verwendet.
///
/// Die geladenen Tasks werden zusätzlich in der Liste Tasks gehalten und dienen als Cache.
/// </summary>
public sealed class LiteDbTaskRepository : ITaskRepository, ITaskTemplateRepository, IDisposable
{
    /// <summary>
    /// Full path resolved against the current working directory at construction time.
    /// </summary>
    public string DatabasePath { get; }
    public List<TaskItem> Tasks { get; } = new();

    public LiteDbTaskRepository(string dbPath = "Tasks.db")
    {
        DatabasePath = Path.GetFullPath(dbPath);
        // Shared mode lets other LiteDatabase instances in the process open the same file.
        _db = new LiteDatabase($"Filename={dbPath};Connection=shared");
        // The schema version is overwritten on every start, whatever the file held before.
        _db.UserVersion = 3;
        // Enums are stored as numbers, so reordering enum members changes the meaning of stored
        // data.
        _db.Mapper.EnumAsInteger = true;

        _col = _db.GetCollection<TaskItem>("tasks");
        _templates = _db.GetCollection<TaskTemplate>("templates");
        _col.EnsureIndex(x => x.Title, false);
        _col.EnsureIndex(x => x.Status, false);
    }

    public event EventHandler<TaskItem>? TaskDeleted;

    // ITaskRepository
    public void Add(TaskItem item)
    {
        _col.Insert(item);
        // The cache is updated only after the insert, so a failing insert leaves the cache
        // unchanged.
        Tasks.Add(item);
    }

    // ITaskRepository
    public void AddRange(IEnumerable<TaskItem> items)
    {
        // The items are enumerated twice, so a lazy sequence must yield the same objects both
        // times.
        _col.InsertBulk(items);
        Tasks.AddRange(items);
    }

    public bool Delete(TaskItem item)
    {
        if (item == null) return false;

        // Removal from the cache uses reference equality and happens even if the database delete
        // fails.
        Tasks.Remove(item);
        var deleted = _col.Delete(item.TaskId);
        if (deleted)
            TaskDeleted?.Invoke(this, item);
        return deleted;
    }

    // ITaskRepository
    public void DeleteAll()
    {
        _col.DeleteAll();
        Tasks.Clear();
    }


    public void Dispose()
    {
        _db.Dispose();
    }

    /// <summary>
    /// Ruft alle Aufgaben aus der Datenbank ab.
    /// Beim ersten Aufruf werden die Aufgaben geladen und in der Liste Tasks zwischengespeichert.
    /// </summary>
    public IEnumerable<TaskItem> GetAll()
    {
        // Only the first call reads the database; later calls return the cache, including tasks
        // added since. Tasks added before the first call are already cached and not read twice.
        if (!isInitialized)
        {
            var cachedIds = Tasks.Select(t => t.TaskId).ToHashSet();
            Tasks.AddRange(_col.FindAll().Where(t => !cachedIds.Contains(t.TaskId)));
            isInitialized = true;
        }
        return Tasks;
    }

    // ITaskRepository
    public TaskItem? GetById(Guid id)
        => _col.FindById(id);

    // ITaskRepository
    public bool Update(TaskItem item)
        => _col.Update(item);

    private readonly ILiteCollection<TaskItem> _col;
    private readonly ILiteCollection<TaskTemplate> _templates;
    private readonly LiteDatabase _db;
    private bool isInitialized;

    // === Template Methods ===
    public void AddTemplate(TaskTemplate template)
    {
        _templates.Insert(template);
    }

    public bool DeleteTemplate(TaskTemplate template)
    {
        return _templates.Delete(template.TemplateId);
    }

    public IEnumerable<TaskTemplate> GetAllTemplates()
    {
        return _templates.FindAll().ToList();
    }

    public bool UpdateTemplate(TaskTemplate template)
    {
        return _templates.Update(template);
    }
}
