using System;
using System.IO;

namespace Aufgaben.Classes
{
    /// <summary>
    /// Decides at start whether the update feature is offered. The installer updates an installed
    /// program that keeps its data in the user profile; when the tasks database lies in the
    /// program's own folder (Local.Databases or a debugger run), the program is run in place and
    /// is not updated.
    /// </summary>
    public static class UpdateAvailability
    {
        public static bool IsUpdateEnabled(string tasksDbPath, string baseDir)
        {
            var dbFolder = Path.GetDirectoryName(Path.GetFullPath(tasksDbPath)) ?? string.Empty;
            var programFolder = Path.GetFullPath(baseDir);
            return !string.Equals(
                dbFolder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                programFolder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                StringComparison.OrdinalIgnoreCase);
        }
    }
}
