using Aufgaben.Helpers;
using System;
using System.Windows;
using Forms = System.Windows.Forms;

namespace Aufgaben.Classes
{
    /// <summary>
    /// The tray icon of the main window, which only hides on close: a click or "Öffnen" shows the
    /// window again, "Beenden" calls the exit request. Disposed when the window closes.
    /// </summary>
    public sealed class TrayIconManager : IDisposable
    {
        private readonly Window _window;
        private readonly Forms.NotifyIcon _notifyIcon;
        private bool _disposed;

        public TrayIconManager(Window window, Action requestExit)
        {
            _window = window;
            var menu = new Forms.ContextMenuStrip();
            menu.Items.Add("Öffnen", null, (_, _) => WindowActivator.BringToFront(_window));
            menu.Items.Add("Beenden", null, (_, _) => requestExit());
            _notifyIcon = new Forms.NotifyIcon
            {
                Icon = LoadIcon(),
                Text = "PSST! Aufgabenverwaltung",
                ContextMenuStrip = menu,
                Visible = true
            };
            _notifyIcon.MouseClick += (_, e) =>
            {
                if (e.Button == Forms.MouseButtons.Left) WindowActivator.BringToFront(_window);
            };
            window.Closed += (_, _) => Dispose();
        }

        private static System.Drawing.Icon LoadIcon()
        {
            try
            {
                var resource = Application.GetResourceStream(new Uri("pack://application:,,,/Aufgaben.ico"));
                if (resource is not null)
                {
                    using var stream = resource.Stream;
                    return new System.Drawing.Icon(stream);
                }
            }
            catch
            {
                // Falls back to the system's application icon below.
            }
            return System.Drawing.SystemIcons.Application;
        }

        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            _notifyIcon.Visible = false;
            _notifyIcon.ContextMenuStrip?.Dispose();
            _notifyIcon.Dispose();
        }
    }
}
