/*
 * Backs the settings view: it binds the Settings model directly and saves it after every property
 * change, and it offers commands to import tasks from an XML file, open the backup folder,
 * schedule a backup restore and check for updates on demand. The constructor creates all commands
 * while the repositories and update service are still null. SetRepository and SetUpdateService
 * fill those fields later, and each calls CommandManager.InvalidateRequerySuggested so WPF
 * re-reads the CanExecute predicates. _taskRepository gates import and restore, and _updateService
 * gates the update command. Every dialog is owned by whatever ResolveOwner returns at that moment.
 */
using System;
using Microsoft.Win32;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Input;
using Aufgaben.Base;
using Aufgaben.Classes;
using Aufgaben.Model;
using Aufgaben.View;
using PsWpfMessageDialog.Model;
using PsWpfMessageDialog.View;

namespace Aufgaben.ViewModel
{
    /// <summary>
    /// ViewModel für die Einstellungsansicht.
    /// Das Settings-Model wird direkt gebunden (kein Copy-Property-Transfer),
    /// sodass neue Felder automatisch ohne Änderung dieser Klasse angezeigt werden.
    /// </summary>
    public class SettingsViewModel : ViewModelBase
    {
        /// <summary>
        /// Null until SetRepository runs; from then on it receives a Save call for every property
        /// change on Settings.
        /// </summary>
        private ISettingsRepository? _settingsRepository;
        /// <summary>
        /// Its DatabasePath decides where backups are looked up, and whether it is null decides if
        /// import is enabled.
        /// </summary>
        private ITaskRepository? _taskRepository;
        /// <summary>
        /// Assigned through SetUpdateService; while it is null the update command stays disabled
        /// and IsUpdateFeatureAvailable is false.
        /// </summary>
        private UpdateService? _updateService;
        private bool _isCheckingForUpdate;
        #region Attribute
        private Settings? _settings = null;
        #endregion

        #region constructor
        /// <summary>
        /// The CanExecute predicates read the fields each time WPF requeries, so commands built
        /// here with null dependencies become usable once the setters run.
        /// </summary>
        public SettingsViewModel()
        {
            ImportCommand = new RelayCommand(ExecuteImport, CanExecuteImport);
            OpenBackupFolderCommand = new RelayCommand(OpenBackupFolder);
            RestoreBackupCommand = new RelayCommand(RestoreBackup, CanExecuteRestoreBackup);
            // The async method is wrapped in a lambda because RelayCommand takes a plain action;
            // the predicate also blocks a second click while IsCheckingForUpdate is true.
            CheckForUpdateNowCommand = new RelayCommand(
                async () => await ExecuteCheckForUpdateNow(),
                () => _updateService != null && !IsCheckingForUpdate);
        }
        #endregion

        #region Properties

        /// <summary>
        /// True solange eine manuelle Update-Prüfung läuft; deaktiviert den Button, um Mehrfachklicks zu verhindern.
        /// </summary>
        public bool IsCheckingForUpdate
        {
            get => _isCheckingForUpdate;
            set
            {
                SetProperty(ref _isCheckingForUpdate, value, nameof(IsCheckingForUpdate));
                // Forces WPF to re-evaluate CanExecute, so the update button disables on true and
                // enables again on false without waiting for user input.
                CommandManager.InvalidateRequerySuggested();
            }
        }

        public Settings? Settings
        {
            get => _settings;
            set => SetProperty(ref _settings, value, nameof(Settings));
        }
        public RelayCommand ImportCommand { get; }
        public RelayCommand OpenBackupFolderCommand { get; }
        public RelayCommand RestoreBackupCommand { get; }
        public RelayCommand CheckForUpdateNowCommand { get; }

        /// <summary>
        /// There is no backing field: the getter reads AutostartHelper each time, and the setter
        /// writes through before raising the change so the binding re-reads the real state.
        /// </summary>
        public bool AutostartEnabled
        {
            get => AutostartHelper.IsEnabled;
            set
            {
                if (value)
                    AutostartHelper.Enable();
                else
                    AutostartHelper.Disable();

                OnPropertyChanged(nameof(AutostartEnabled));
            }
        }

        /// <summary>
        /// Becomes true only when an import added at least one task; nothing in this class resets
        /// it.
        /// </summary>
        public bool TasksImported { get; private set; }

        #endregion

        #region Methods
        public void SetRepository(ISettingsRepository repository, ITaskRepository taskRepository, ref Settings settings)
        {
            _settingsRepository = repository;
            _taskRepository = taskRepository;
            // The handler saves the whole Settings object on any property change, so the view
            // needs no explicit save action.
            Settings = settings;
            // Direkte Speicherung bei jeder Änderung
            Settings.PropertyChanged += (s, e) => _settingsRepository.Save(Settings);
            // Befehle neu bewerten, sobald das Repository zur Verfügung steht
            // (sonst bleiben "Aufgaben importieren" und "Sicherungsordner öffnen" wegen
            // vorher null-gesetztem Repository dauerhaft deaktiviert stehen).
            CommandManager.InvalidateRequerySuggested();
        }

        private void OpenBackupFolder()
        {
            string folder = GetBackupFolder();
            // The folder is created first so Explorer is never started on a path that does not
            // exist.
            if (!Directory.Exists(folder))
                Directory.CreateDirectory(folder);
            Process.Start("explorer.exe", folder);
        }

        /// <summary>
        /// Ermittelt den Backup-Ordner anhand des aktuell aktiven Aufgaben-Speicherorts
        /// (der Backup liegt immer im Unterordner "Backups" neben der Datenbankdatei).
        /// Standardwert: %AppData%\PSST!\Aufgaben\Backups.
        /// </summary>
        private string GetBackupFolder()
        {
            // Without a repository or database path, the path below under ApplicationData is used
            // instead.
            var databasePath = _taskRepository?.DatabasePath;
            if (!string.IsNullOrWhiteSpace(databasePath))
                return BackupService.GetBackupDirectory(databasePath);

            return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "PSST!", "Aufgaben", "Backups");
        }
        #endregion

        #region Wiederherstellung aus Backup

        private bool CanExecuteRestoreBackup()
        {
            // Backups are found relative to the database file, so restore stays disabled without a
            // path.
            return !string.IsNullOrWhiteSpace(_taskRepository?.DatabasePath);
        }

        /// <summary>
        /// Listet die vorhandenen Backups auf und merkt nach Bestätigung ein einzelnes,
        /// durch den Benutzer ausgewähltes Backup zur Wiederherstellung beim nächsten
        /// Start vor. Der aktuelle Zustand wird vorher automatisch gesichert, sodass die
        /// Wiederherstellung selbst rückgängig gemacht werden kann.
        /// </summary>
        private void RestoreBackup()
        {
            Window? owner = ResolveOwner();
            var databasePath = _taskRepository?.DatabasePath;
            // Re-checked here because the command can also run without its CanExecute being
            // consulted.
            if (string.IsNullOrWhiteSpace(databasePath))
                return;

            var backups = BackupService.GetBackups(databasePath);
            // An empty list ends the flow with an information dialog; the restore dialog never
            // opens.
            if (backups.Count == 0)
            {
                WpfMessageDialog.Show(owner,
                    title: "Keine Sicherungen",
                    headline: "Keine Sicherungen vorhanden",
                    message: "Im Backup-Ordner liegt noch keine Sicherung. Sicherungen werden " +
                             "automatisch bei jedem Start der Anwendung angelegt.");
                return;
            }

            // The pending flag lets the dialog offer to discard a restore scheduled earlier.
            var dialog = new BackupRestoreView(backups, BackupService.HasPendingRestore(databasePath))
            {
                Owner = owner
            };
            // Cancelling or closing the dialog (false or null) aborts with no change.
            if (dialog.ShowDialog() != true)
                return;

            // Discarding wins over any selection, so a selected backup is ignored here.
            if (dialog.DiscardPendingRestoreRequested)
            {
                BackupService.CancelPendingRestore(databasePath);
                WpfMessageDialog.Show(owner,
                    title: "Vormerkung verworfen",
                    headline: "Vormerkung verworfen",
                    message: "Beim nächsten Start wird kein Backup wiederhergestellt.");
                return;
            }

            var selectedBackup = dialog.SelectedBackup;
            if (selectedBackup == null)
                return;

            var confirmation = WpfMessageDialog.Show(owner,
                title: "Backup wiederherstellen",
                headline: "Wiederherstellung vormerken?",
                message: $"Der Aufgabenbestand wird beim nächsten Start der Anwendung durch " +
                         $"den Stand vom {selectedBackup.CreatedAtDisplay} ersetzt.\n\n" +
                         "Der aktuelle Stand wird davor automatisch im Backup-Ordner gesichert und " +
                         "kann auf demselben Weg zurückgeholt werden.",
                messageDialogType: MessageDialogType.Question,
                messageDialogButtons: MessageDialogButtons.OKCancel);
            // Anything but OK, including closing the dialog, leaves the state unchanged.
            if (confirmation != MessageDialogResult.OK)
                return;

            try
            {
                // This only records the chosen backup file; the messages around it tell the user
                // the switch happens at the next start.
                BackupService.MarkForRestore(databasePath, selectedBackup.FilePath);
            }
            catch (Exception ex)
            {
                WpfMessageDialog.Show(owner,
                    title: "Fehler",
                    headline: "Wiederherstellung nicht vorgemerkt",
                    message: $"Die Sicherung konnte nicht vorgemerkt werden:\n{ex.Message}",
                    messageDialogType: MessageDialogType.ErrorInfo);
                // Returning here stops the success message from appearing after a failure.
                return;
            }

            WpfMessageDialog.Show(owner,
                title: "Wiederherstellung vorgemerkt",
                headline: "Neustart erforderlich",
                message: $"Der Stand vom {selectedBackup.CreatedAtDisplay} wird beim nächsten " +
                         "Start der Anwendung wiederhergestellt.\n\n" +
                         "Bitte die Anwendung dazu beenden und neu starten.");
        }

        /// <summary>
        /// Bevorzugt das aktive Fenster (z. B. das geöffnete Settings-Fenster) als Owner,
        /// ansonsten das Hauptfenster.
        /// </summary>
        private static Window? ResolveOwner()
        {
            // Takes the first active window, falling back to MainWindow; the result can be null,
            // and the dialogs receive it as given.
            return Application.Current!.Windows.OfType<Window>().FirstOrDefault(w => w.IsActive)
                ?? Application.Current!.MainWindow;
        }
        #endregion

        #region Update

        /// <summary>
        /// A computed property, so SetUpdateService raises its change by hand.
        /// </summary>
        public bool IsUpdateFeatureAvailable => _updateService != null;

        /// <summary>
        /// Passing null switches the update feature off again.
        /// </summary>
        public void SetUpdateService(UpdateService? updateService)
        {
            _updateService = updateService;
            OnPropertyChanged(nameof(IsUpdateFeatureAvailable));
            CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Manuelle Update-Prüfung auf Anforderung des Benutzers.
        /// </summary>
        private async System.Threading.Tasks.Task ExecuteCheckForUpdateNow()
        {
            if (_updateService == null)
                return;

            // Resolved before the await, so the result dialog belongs to the window that was
            // active when the user clicked.
            Window? owner = ResolveOwner();

            IsCheckingForUpdate = true;
            UpdateCheckResult result;
            try
            {
                // If CheckNowAsync throws, the finally block still clears the flag and the
                // exception leaves this method before the switch.
                result = await _updateService.CheckNowAsync();
            }
            finally
            {
                IsCheckingForUpdate = false;
            }

            // A result not listed below shows no dialog.
            switch (result)
            {
                case UpdateCheckResult.UpdateFound:
                    new UpdateView(_updateService) { Owner = owner }.ShowDialog();
                    break;
                case UpdateCheckResult.NoUpdateAvailable:
                    WpfMessageDialog.Show(owner,
                        title: "Kein Update verfügbar",
                        headline: "Kein Update verfügbar",
                        message: "Sie verwenden bereits die aktuelle Version.");
                    break;
                case UpdateCheckResult.NotConfigured:
                    WpfMessageDialog.Show(owner,
                        title: "Nicht konfiguriert",
                        headline: "Update-Prüfung nicht konfiguriert",
                        message: "Es ist keine Update-URL konfiguriert (aufgaben.config.json).",
                        messageDialogType: MessageDialogType.Warning);
                    break;
                case UpdateCheckResult.Error:
                    WpfMessageDialog.Show(owner,
                        title: "Fehler",
                        headline: "Update-Prüfung fehlgeschlagen",
                        message: _updateService.ErrorMessage ?? "Unbekannter Fehler.",
                        messageDialogType: MessageDialogType.ErrorInfo);
                    break;
            }
        }

        #endregion

        #region import

        private bool CanExecuteImport()
        {
            // Import needs only the task repository, not the settings repository.
            return _taskRepository != null;
        }

        /// <summary>
        /// Importiert Aufgaben aus der XML-Datei der alten Aufgabenliste.
        /// Dateiauswahl und Ergebnisdialog liegen im ViewModel, der eigentliche Import
        /// erfolgt über <see cref="OldAppImportService"/>.
        /// </summary>
        private void ExecuteImport()
        {
            var defaultFile = OldAppImportService.DefaultTasksFilePath;

            var openFileDialog = new OpenFileDialog
            {
                Title = "Aufgaben-Datei der alten App auswählen",
                Filter = "XML-Datei (tasks.xml)|tasks.xml|Alle XML-Dateien (*.xml)|*.xml",
                FileName = "tasks.xml"
            };
            // The old app's folder is the starting directory only when its default file exists;
            // otherwise the dialog picks its own folder.
            if (File.Exists(defaultFile))
                openFileDialog.InitialDirectory = Path.GetDirectoryName(defaultFile);

            if (openFileDialog.ShowDialog() != true)
                return;

            try
            {
                var service = new OldAppImportService();
                // CanExecuteImport keeps this command disabled while _taskRepository is null,
                // which the null-forgiving operator relies on.
                var result = service.Import(openFileDialog.FileName, _taskRepository!);

                // With 0 imported the flag keeps its earlier value, even if warnings were
                // produced.
                if (result.ImportedCount > 0)
                    TasksImported = true;

                var sb = new StringBuilder();
                sb.AppendLine($"{result.ImportedCount} Aufgabe(n) wurden erfolgreich importiert.");

                // Example: 3 tasks and 1 warning give the count line, a blank line, "Hinweise:"
                // and one bullet, shown as a Warning dialog; 3 tasks and no warnings give only the
                // count line, as InformationInfo.
                if (result.Warnings.Count > 0)
                {
                    sb.AppendLine();
                    sb.AppendLine("Hinweise:");
                    foreach (var warning in result.Warnings)
                        sb.AppendLine($"• {warning}");
                }

                WpfMessageDialog.Show(ResolveOwner(),
                    title: "Import abgeschlossen",
                    headline: "Import abgeschlossen",
                    message: sb.ToString(),
                    messageDialogType: result.Warnings.Count > 0 ? MessageDialogType.Warning : MessageDialogType.InformationInfo);
            }
            catch (Exception ex)
            {
                // Any exception from the file or the import service ends here, and TasksImported
                // keeps its earlier value.
                WpfMessageDialog.Show(ResolveOwner(),
                    title: "Import fehlgeschlagen",
                    headline: "Import fehlgeschlagen",
                    message: $"Die Datei konnte nicht importiert werden:\n{ex.Message}",
                    messageDialogType: MessageDialogType.ErrorInfo);
            }
        }
        #endregion
    }
}
