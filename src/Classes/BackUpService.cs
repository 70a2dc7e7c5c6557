/*
 * Keeps backup copies of a database file in a "Backups" folder next to it and restores one of them
 * in two steps. MarkForRestore copies the chosen backup to a marker file beside the database.
 * ApplyPendingRestore, run while the database is closed, moves that copy over the database. The
 * marker file is the only shared state: if it exists, a restore is pending. ApplyPendingRestore
 * always removes it, and CancelPendingRestore removes it on request. Before overwriting, the
 * current database is saved into the backup folder with the pre-restore suffix, so GetBackups
 * lists it like any other backup.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Aufgaben.Classes
{
    public static class BackupService
    {
        /// <summary>Unterordner für automatische Sicherungskopien.</summary>
        public const string BackupFolderName = "Backups";
        /// <summary>Suffix für Dateien, die von einer Wiederherstellung erstellt wurden.</summary>
        public const string PreRestoreSuffix = "_vor-Wiederherstellung";

        /// <summary>Suffix der Marker-Datei für eine ausstehende Wiederherstellung.</summary>
        private const string RestoreMarkerSuffix = "_restore";
        private const string TimestampFormat = "yyyyMMdd_HHmmss";

        /// <summary>
        /// Resolves the full path first, so a relative path such as "data\tasks.db" gives
        /// "&lt;current directory&gt;\data\Backups".
        /// </summary>
        public static string GetBackupDirectory(string dbPath)
            => Path.Combine(Path.GetDirectoryName(Path.GetFullPath(dbPath))!, BackupFolderName);

        /// <summary>
        /// For C:\x\tasks.db the marker is C:\x\tasks_restore.db. It sits beside the database, not
        /// in the backup folder, so GetBackups never lists it even though it matches the name
        /// pattern.
        /// </summary>
        public static string GetRestoreMarkerPath(string dbPath)
        {
            var full = Path.GetFullPath(dbPath);
            return Path.Combine(
                Path.GetDirectoryName(full)!,
                Path.GetFileNameWithoutExtension(full) + RestoreMarkerSuffix + Path.GetExtension(full));
        }

        public static bool HasPendingRestore(string dbPath) => File.Exists(GetRestoreMarkerPath(dbPath));

        /// <summary>Liest alle verfügbaren Sicherungsdateien, neueste zuerst.</summary>
        public static IReadOnlyList<BackupEntry> GetBackups(string dbPath)
        {
            var dir = GetBackupDirectory(dbPath);
            if (!Directory.Exists(dir))
                return Array.Empty<BackupEntry>();

            // The base name without extension is the prefix for both the file search and the
            // timestamp parsing.
            var baseName = Path.GetFileNameWithoutExtension(Path.GetFullPath(dbPath));

            // Matches "<base>_*.db" in the backup folder. Entries whose names don't parse get a
            // null CreatedAt and sort last, through DateTime.MinValue. Equal times fall back to
            // the file name, descending.
            return Directory
                .GetFiles(dir, baseName + "_*.db")
                .Select(file =>
                {
                    var nameWithoutExt = Path.GetFileNameWithoutExtension(file);
                    return new BackupEntry(
                        file,
                        TryParseTimestamp(nameWithoutExt, baseName),
                        new FileInfo(file).Length,
                        nameWithoutExt.Contains(PreRestoreSuffix, StringComparison.OrdinalIgnoreCase));
                })
                .OrderByDescending(entry => entry.CreatedAt ?? DateTime.MinValue)
                .ThenByDescending(entry => entry.FileName, StringComparer.OrdinalIgnoreCase)
                .ToList();
        }

        /// <summary>
        /// Only the 15 characters right after "&lt;base&gt;_" are read as yyyyMMdd_HHmmss. Any text
        /// after them, such as the pre-restore suffix or a "-1" counter, is ignored. The prefix
        /// check ignores case.
        /// </summary>
        public static DateTime? TryParseTimestamp(string fileNameWithoutExtension, string baseName)
        {
            var prefix = baseName + "_";
            if (!fileNameWithoutExtension.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                return null;

            var rest = fileNameWithoutExtension[prefix.Length..];
            // A remainder shorter than the format gives null instead of a range error on the slice
            // below.
            if (rest.Length < TimestampFormat.Length)
                return null;

            return DateTime.TryParseExact(rest[..TimestampFormat.Length], TimestampFormat,
                CultureInfo.InvariantCulture, DateTimeStyles.None, out var result)
                ? result
                : null;
        }

        /// <summary>
        /// Markiert eine Sicherung für den nächsten Start. Die Wiederherstellung wird nach dem
        /// Schließen der Datenbank und vor dem erneuten Öffnen durchgeführt.
        /// </summary>
        public static void MarkForRestore(string dbPath, string backupFilePath)
        {
            // The check runs before the marker is touched, so an earlier pending restore stays in
            // place. A valid second call overwrites the marker, and the last call wins.
            if (!File.Exists(backupFilePath))
                throw new FileNotFoundException("Die gewählte Sicherungsdatei existiert nicht.", backupFilePath);

            // Die Sicherung bleibt im Backup-Ordner erhalten. Der Marker ist nur eine temporäre Kopie neben der Datenbank
            File.Copy(backupFilePath, GetRestoreMarkerPath(dbPath), overwrite: true);
        }

        public static void CancelPendingRestore(string dbPath)
        {
            var marker = GetRestoreMarkerPath(dbPath);
            if (File.Exists(marker))
                File.Delete(marker);
        }

        /// <summary>
        /// Wird nach dem Schließen der Datenbank aufgerufen: Übernimmt eine markierte Sicherung
        /// und räumt anschließend die Log-Datei der Datenbank auf.
        /// </summary>
        public static BackupRestoreResult ApplyPendingRestore(string dbPath)
        {
            // Without a marker there is nothing to do, and nothing is deleted.
            var marker = GetRestoreMarkerPath(dbPath);
            if (!File.Exists(marker))
                return new BackupRestoreResult(BackupRestoreOutcome.NotRequested, null, null);

            var full = Path.GetFullPath(dbPath);
            // The backup is first copied to "<db>.restoring" and then moved over the database. The
            // database is therefore only replaced by a fully written file.
            var staged = full + ".restoring";
            string? preRestore = null;

            try
            {
                // Aktuellen Zustand (defekt oder nicht) sichern, bevor er überschrieben wird
                if (File.Exists(full))
                    preRestore = CreatePreRestoreCopy(full);

                File.Copy(marker, staged, overwrite: true);
                File.Move(staged, full, overwrite: true);

                // Deletes the log file beside the database, e.g. tasks-log.db for tasks.db,
                // because it belongs to the replaced state. A failed delete does not affect the
                // result.
                TryDelete(Path.Combine(
                    Path.GetDirectoryName(full)!,
                    Path.GetFileNameWithoutExtension(full) + "-log" + Path.GetExtension(full)));

                return new BackupRestoreResult(BackupRestoreOutcome.Restored, preRestore, null);
            }
            catch (Exception ex)
            {
                // Drops a partial staging file. The pre-restore copy path is still returned if the
                // copy was made before the error.
                TryDelete(staged);
                return new BackupRestoreResult(BackupRestoreOutcome.Failed, preRestore, ex.Message);
            }
            finally
            {
                // Runs on success and on failure, so a failed restore is not tried again at the
                // next call.
                TryDelete(marker);
            }
        }

        /// <summary>
        /// Always uses the ".db" extension and a local DateTime.Now stamp, so GetBackups finds the
        /// copy, parses its time and marks it as a pre-restore copy.
        /// </summary>
        private static string CreatePreRestoreCopy(string fullDbPath)
        {
            var dir = GetBackupDirectory(fullDbPath);
            Directory.CreateDirectory(dir);

            var baseName = Path.GetFileNameWithoutExtension(fullDbPath);
            var stamp = DateTime.Now.ToString(TimestampFormat, CultureInfo.InvariantCulture);
            var path = Path.Combine(dir, $"{baseName}_{stamp}{PreRestoreSuffix}.db");

            var counter = 1;
            // If the same second already has a copy, "-1", "-2" and so on are appended until a
            // name is free.
            while (File.Exists(path))
                path = Path.Combine(dir, $"{baseName}_{stamp}{PreRestoreSuffix}-{counter++}.db");

            File.Copy(fullDbPath, path);
            return path;
        }

        /// <summary>
        /// Only IO and access errors are swallowed, so cleanup cannot turn a finished restore into
        /// a failure. Other exceptions still propagate.
        /// </summary>
        private static void TryDelete(string path)
        {
            try
            {
                if (File.Exists(path))
                    File.Delete(path);
            }
            catch (IOException)
            {
            }
            catch (UnauthorizedAccessException)
            {
            }
        }
    }
}
