using System;
using System.Globalization;
using System.IO;

namespace Aufgaben.Classes
{
    /// <summary>
    /// Ein Eintrag in der Liste der Sicherungsdateien.
    /// </summary>
public sealed class BackupEntry
{
        /// <summary>
        /// CreatedAt is null when the file name does not carry a parsable timestamp; sorting and
        /// display both fall back for that case.
        /// </summary>
        public BackupEntry(string filePath, DateTime? createdAt, long sizeBytes, bool isPreRestoreCopy)
        {
            FilePath = filePath;
            CreatedAt = createdAt;
            SizeBytes = sizeBytes;
            IsPreRestoreCopy = isPreRestoreCopy;
        }

        /// <summary>Vollständiger Pfad der Sicherungsdatei.</summary>
        public string FilePath { get; }
        /// <summary>Lokaler Erstellungszeitpunkt (aus dem Dateinamen).</summary>
        public DateTime? CreatedAt { get; }
        /// <summary>Größe in Byte.</summary>
        public long SizeBytes { get; }
        /// <summary>True, wenn es eine Sicherung des Zustands vor einer Wiederherstellung ist.</summary>
        public bool IsPreRestoreCopy { get; }

        /// <summary>
        /// Used as the display fallback and as the secondary sort key when timestamps tie or are
        /// missing.
        /// </summary>
        public string FileName => Path.GetFileName(FilePath);

        /// <summary>Anzeige des Zeitpunkts, Fallback auf den Dateinamen.</summary>
        public string CreatedAtDisplay =>
            CreatedAt.HasValue
                ? CreatedAt.Value.ToString("ddd, dd.MM.yyyy HH:mm:ss", CultureInfo.CurrentCulture)
                : FileName;

        /// <summary>Anzeige der Dateigröße (KB/MB).</summary>
        public string SizeDisplay =>
            SizeBytes >= 1024 * 1024 ? $"{SizeBytes / 1024.0 / 1024.0:N1} MB"
            : SizeBytes >= 1024 ? $"{SizeBytes / 1024.0:N1} KB"
            : $"{SizeBytes} B";

        /// <summary>
        /// Every file that does not end in the pre-restore suffix counts as automatic, including
        /// manually copied ones that match the name pattern.
        /// </summary>
        public string KindDisplay => IsPreRestoreCopy ? "vor Wiederherstellung" : "automatisch";
    }
}
