using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Windows;
using System.Windows.Media.Imaging;
using System.Windows.Input;
using System.Diagnostics;
using Aufgaben.Model;

namespace Aufgaben.View
{
    public partial class AboutView : Window
    {
        /// <summary>
        /// Konstruktor für die AboutView.
        /// </summary>
        /// <param name="tasks">Alle geladenen Aufgaben zur Berechnung der Statistik.</param>
        public AboutView(IEnumerable<TaskItem> tasks)
        {
            // This must run first, because the named elements filled below are null until it has
            // run.
            InitializeComponent();
            LoadIcon();
            LoadVersion();
            LoadStatistics(tasks);
            LoadLinks();
        }

        /// <summary>
        /// Lädt das Anwendungssymbol dynamisch zur Laufzeit.
        /// </summary>
        private void LoadIcon()
        {
            try
            {
                var uri = new Uri("pack://application:,,,/Aufgaben.ico");
                AppIcon.Source = new BitmapImage(uri);
            }
            catch
            {
                // Bild bleibt bei Fehler leer
            }
        }

        /// <summary>
        /// Ermittelt die Versionsnummer dynamisch aus der Assembly.
        /// </summary>
        private void LoadVersion()
        {
            var version = Assembly.GetExecutingAssembly().GetName().Version;
            TextBlockVersion.Text = version != null ? $"Version {version.Major}.{version.Minor}.{version.Build}.{version.Revision}" : "Version unbekannt";
        }

        /// <summary>
        /// Berechnet die detaillierte Aufschlüsselung der Aufgaben nach Status.
        /// </summary>
        private void LoadStatistics(IEnumerable<TaskItem> allTasks)
        {
            // Follow-ups are excluded before counting, so the total covers only the remaining
            // tasks. ToList enumerates the sequence once for all six counts.
            var activeTasks = allTasks.Where(t => !t.IsPendingFollowUp).ToList();

            TextTotalTasks.Text = activeTasks.Count.ToString();
            TextOpenTasks.Text = activeTasks.Count(t => t.Status == AufgabenStatus.Neu).ToString();
            TextActiveTasks.Text = activeTasks.Count(t => t.Status == AufgabenStatus.Aktiv).ToString();
            TextDoneTasks.Text = activeTasks.Count(t => t.Status == AufgabenStatus.Fertig).ToString();
            TextPausedTasks.Text = activeTasks.Count(t => t.Status == AufgabenStatus.Pausiert).ToString();
            TextCancelledTasks.Text = activeTasks.Count(t => t.Status == AufgabenStatus.Abgebrochen).ToString();
        }

        /// <summary>
        /// Initalisiert die Standard-URIs der Hyperlinks.
        /// </summary>
        private void LoadLinks()
        {
            HyperlinkHomepage.NavigateUri = new Uri("https://www.softwarehaus.example");
            HyperlinkMail.NavigateUri = new Uri("mailto:support@softwarehaus.example");
        }

        /// <summary>
        /// Globaler Event-Handler für Hyperlink-Navigations (Webseite, Mail).
        /// </summary>
        private void Hyperlink_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
        {
            // UseShellExecute must be true so the shell opens the URL or mailto link with its
            // default handler. Without it, .NET tries to start the URI as an executable and fails.
            Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri) { UseShellExecute = true });
            e.Handled = true;
        }

        /// <summary>
        /// Öffnet die Lizenzdatei im Standard-Browser.
        /// </summary>
        private void ButtonLicense_Click(object sender, RoutedEventArgs e)
        {
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "License.html");
            if (File.Exists(path))
            {
                // This also uses the shell so the HTML file opens in its associated program. If
                // the file is missing, the click does nothing.
                Process.Start(new ProcessStartInfo(path) { UseShellExecute = true });
            }
        }

        /// <summary>
        /// Schließt den Dialog.
        /// </summary>
        private void ButtonClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Erlaubt manuelles Auslösen des Fehlerberichts-Dialogs via Strg+Umschalt+T zu Testzwecken.
        /// </summary>
        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            // The modifiers must equal exactly Ctrl+Shift, so Ctrl+Shift+Alt+T does not trigger
            // the test.
            if (e.Key == Key.T && Keyboard.Modifiers == (ModifierKeys.Control | ModifierKeys.Shift))
            {
                e.Handled = true;

                var testEx = new InvalidOperationException("Dies ist eine Test-Exception zur Überprüfung des Fehlerberichts-Dialogs.\nInner Exception: Simulierter Untergeordneter Fehler.");
                testEx.Data["Quelle"] = "Manueller Test über Strg+Umschalt+T im Info-Dialog";

                // The exception is not caught here and leaves the KeyDown handler as an unhandled
                // exception.
                throw testEx;
            }
        }
    }
}
