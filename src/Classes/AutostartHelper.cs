/*
 * Turns launch at logon on and off with a shortcut in the current user's Startup folder. The
 * shortcut file is the only state, so IsEnabled just checks that it exists, and Enable and Disable
 * may be called in any order.
 */
using System;
using System.IO;
using System.Reflection;

namespace Aufgaben.Classes
{
    public static class AutostartHelper
    {
        private static readonly string ShortcutName = "Aufgaben.lnk";

        private static string StartupFolder => Environment.GetFolderPath(Environment.SpecialFolder.Startup);
        private static string ShortcutPath => Path.Combine(StartupFolder, ShortcutName);

        public static bool IsEnabled => File.Exists(ShortcutPath);

        public static void Enable()
        {
            // Without a process path, the assembly location is used with ".dll" replaced by
            // ".exe".
            string appPath = Environment.ProcessPath
                ?? Assembly.GetExecutingAssembly().Location.Replace(".dll", ".exe");

            // Via IDispatch (WScript.Shell)
            Type? shellType = Type.GetTypeFromProgID("WScript.Shell");
            // The shell object is late-bound, so CreateShortcut and the shortcut's properties are
            // resolved only at runtime through dynamic.
            dynamic shell = Activator.CreateInstance(shellType!)!;
            dynamic shortcut = shell.CreateShortcut(ShortcutPath);
            shortcut.TargetPath = appPath;
            shortcut.WorkingDirectory = Path.GetDirectoryName(appPath);
            shortcut.Description = "Aufgaben";
            shortcut.Save();
        }

        public static void Disable()
        {
            // The existence check makes Disable do nothing when autostart is already off.
            if (File.Exists(ShortcutPath))
            {
                File.Delete(ShortcutPath);
            }
        }
    }
}
