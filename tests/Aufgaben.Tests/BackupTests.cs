/*
 * Tests BackupService against a throwaway folder. Task databases are written with
 * LiteDbTaskRepository and copied by hand into the backup folder that BackupService reports. The
 * tests then check how backups are listed, and how a restore is marked, applied, reported on
 * failure and cancelled. Each helper opens its own repository and disposes it when it returns, so
 * the database file is closed before the test copies or restores it.
 */
using Aufgaben.Classes;
using Aufgaben.Model;
using Xunit;

namespace Aufgaben.Tests;

public class BackupTests
{
    /// <summary>
    /// Empties the database and adds one new task per title, so after each call the file holds
    /// exactly these titles.
    /// </summary>
    private static void StoreTasks(string db, params string[] titles)
    {
        using var repo = new LiteDbTaskRepository(db);
        repo.DeleteAll();
        foreach (var title in titles) repo.Add(TasksFactory.CreateTaskItem(title));
    }

    /// <summary>
    /// Sorted, so assertions do not depend on the order the repository returns tasks in.
    /// </summary>
    private static string[] Titles(string db)
    {
        using var repo = new LiteDbTaskRepository(db);
        return repo.GetAll().Select(t => t.Title).OrderBy(t => t).ToArray();
    }

    [Fact]
    public void Marked_backup_is_listed_and_applied_at_next_start()
    {
        using var dir = new TempDir();
        var db = dir.File("Tasks.db");
        var backups = BackupService.GetBackupDirectory(db);
        Directory.CreateDirectory(backups);
        StoreTasks(db, "alt");
        File.Copy(db, Path.Combine(backups, "Tasks_20240101_120000.db"));
        StoreTasks(db, "neuer");
        File.Copy(db, Path.Combine(backups, "Tasks_20240102_120000.db"));
        // This copy has a different name prefix, and the listing below leaves it out.
        File.Copy(db, Path.Combine(backups, "Settings_20240103_120000.db"));
        StoreTasks(db, "aktuell");

        var listed = BackupService.GetBackups(db);
        // Newest comes first, so listed[1] is the copy holding "alt". The files were just created,
        // so CreatedAt matching the stamp shows it is read from the file name.
        Assert.Equal(["Tasks_20240102_120000.db", "Tasks_20240101_120000.db"], listed.Select(b => b.FileName));
        Assert.Equal(new DateTime(2024, 1, 2, 12, 0, 0), listed[0].CreatedAt);

        Assert.Equal(BackupRestoreOutcome.NotRequested, BackupService.ApplyPendingRestore(db).Outcome);
        BackupService.MarkForRestore(db, listed[1].FilePath);
        Assert.True(BackupService.HasPendingRestore(db));
        // Marking alone leaves the current database untouched; the swap waits for
        // ApplyPendingRestore.
        Assert.Equal(["aktuell"], Titles(db));

        // Puts the marked copy in place of the database and clears the mark. SafetyCopyPath points
        // to a copy of the database as it was before, which GetBackups lists with IsPreRestoreCopy
        // set.
        var result = BackupService.ApplyPendingRestore(db);

        Assert.Equal(BackupRestoreOutcome.Restored, result.Outcome);
        Assert.False(BackupService.HasPendingRestore(db));
        Assert.Equal(["alt"], Titles(db));
        Assert.Equal(["aktuell"], Titles(result.SafetyCopyPath!));
        Assert.True(BackupService.GetBackups(db).Single(b => b.FilePath == result.SafetyCopyPath).IsPreRestoreCopy);
    }

    [Fact]
    public void Failed_restore_is_reported_and_not_retried()
    {
        using var dir = new TempDir();
        var db = dir.File("Tasks.db");
        var backup = dir.File("backup.db");
        StoreTasks(backup, "alt");
        // A missing backup file makes MarkForRestore throw without leaving a mark.
        Assert.Throws<FileNotFoundException>(() => BackupService.MarkForRestore(db, dir.File("fehlt.db")));
        Assert.False(BackupService.HasPendingRestore(db));

        // The database path is taken by a folder, so the restored file cannot be moved there.
        Directory.CreateDirectory(db);
        BackupService.MarkForRestore(db, backup);
        // On failure the result carries a message, the mark is still cleared so the next start
        // does not try again, and no db + ".restoring" file is left behind.
        var result = BackupService.ApplyPendingRestore(db);

        Assert.Equal(BackupRestoreOutcome.Failed, result.Outcome);
        Assert.False(string.IsNullOrEmpty(result.ErrorMessage));
        Assert.False(BackupService.HasPendingRestore(db));
        Assert.False(File.Exists(db + ".restoring"));
    }

    [Fact]
    public void Cancelled_restore_leaves_the_database()
    {
        using var dir = new TempDir();
        var db = dir.File("Tasks.db");
        StoreTasks(db, "aktuell");
        var backup = dir.File("backup.db");
        StoreTasks(backup, "alt");

        BackupService.MarkForRestore(db, backup);
        // Cancelling removes the mark, so applying afterwards reports NotRequested and the
        // database keeps "aktuell".
        BackupService.CancelPendingRestore(db);

        Assert.Equal(BackupRestoreOutcome.NotRequested, BackupService.ApplyPendingRestore(db).Outcome);
        Assert.Equal(["aktuell"], Titles(db));
    }
}
