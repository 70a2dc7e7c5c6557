using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using Aufgaben.Classes;
using Aufgaben.Helpers;
using Aufgaben.Model;
using Aufgaben.View;
using Aufgaben.ViewModel;
using PsWpfMessageDialog.Model;
using PsWpfMessageDialog.View;

namespace Aufgaben;

// ReSharper disable once RedundantExtendsListEntry
public partial class MainWindow : Window
{
    private readonly ReminderService _reminderService;

    private readonly ISettingsRepository _settingsRepository;
    private UpdateService? _updateService;
    private TrayIconManager? _trayIconManager;
    private bool _isExiting;
    private Settings? _settings;
    private string? _settingsDatabaseFileName = "Settings.db";
    private string? _settingsDatabasePath;
    private string? _tasksDatabaseFileName = "Tasks.db";
    private string? _tasksDatabasePath;
    private readonly string? _dataDirectoryOverride;
    private const int DefaultBackupCount = 5;
    private BackupRestoreResult? _backupRestoreResult;
    private bool _isApplyingGroupExpansionState;

    public MainWindow() : this(null)
    {
    }

    /// <summary>
    /// <para>Represents the main window of the Aufgabenverwaltung application.</para>
    /// <para>Used in unit tests, where a specific data directory can be provided.</para>
    /// <para>Ensures the database is stored in a specific folder.</para>
    /// </summary>
    public MainWindow(string? dataDirectoryOverride)
    {
        _dataDirectoryOverride = dataDirectoryOverride;
        InitializeComponent();
        Title = $"PSST! Aufgabenverwaltung - Version {Assembly.GetExecutingAssembly().GetName().Version?.ToString(4)}";
        SetDatabasePaths();
        CreateDatabaseBackup(_settingsDatabasePath!, DefaultBackupCount);
        _settingsRepository = new LiteDbSettingsRepository(_settingsDatabasePath!);
        LoadWindowPosition();
        CreateDatabaseBackup(_tasksDatabasePath!, _settings?.BackupCount ?? DefaultBackupCount);
        _backupRestoreResult = BackupService.ApplyPendingRestore(_tasksDatabasePath!);
        var taskRepository = new LiteDbTaskRepository(_tasksDatabasePath!);
        var viewModel = new TaskListViewModel(taskRepository, _settingsRepository, _settings, taskRepository);
        _reminderService =
            new ReminderService(taskRepository, _settings, viewModel.Tasks, viewModel.SetDoneWithFollowUps,
                viewModel.AddFollowUpForTask, viewModel.RemoveFollowUpForTask);
        viewModel.UpdateAutoWidthsColumns += TaskListViewModelUpdateAutoWidthsColumns;
        DataContext = viewModel;
        viewModel.DialogService = new DialogService(this);
        if (UpdateAvailability.IsUpdateEnabled(_tasksDatabasePath!, AppDomain.CurrentDomain.BaseDirectory))
        {
            _updateService = new UpdateService(_settings);
            viewModel.SetUpdateService(_updateService);
        }
        AufgabenDetailsView.DialogService = new DialogService(this);
        AufgabenDetailsView.Settings = _settings;
        ButtonExportToPlainText.Visibility = File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Export.Enabled"))
            ? Visibility.Visible
            : Visibility.Collapsed;
        _trayIconManager = new TrayIconManager(this, RequestExitFromTray);
    }

    public ObservableCollection<Task> ActiveReminders { get; set; } = [];

    private void ListViewTasks_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        if (DataContext is TaskListViewModel viewModel) viewModel.IsDetailsPanelEnabled = true;
    }


    private void ControlNewTask_KeyDown(object sender, KeyEventArgs e)
    {
        if (e.Key == Key.Return)
        {
            ButtonCreateTask.Focus();
        }
    }

    private void ListViewTasks_PreviewKeyDown(object sender, KeyEventArgs e)
    {
        if (DataContext is not TaskListViewModel viewModel) return;
        // Entf nur, wenn keine Modifier-Taste gedrückt ist.
        if (e.Key == Key.Delete && Keyboard.Modifiers == ModifierKeys.None)
        {
            if (viewModel.SelectedItems.Count > 0)
            {
                viewModel.DeleteTaskCommand.Execute(null);
                e.Handled = true;
            }
        }
        else if (e.Key == Key.Return && Keyboard.Modifiers == ModifierKeys.Control)
        {
            if (viewModel.SetSelectedTasksDoneCommand.CanExecute(null))
            {
                viewModel.SetSelectedTasksDoneCommand.Execute(null);
                e.Handled = true;
            }
        }
        else if (e.Key == Key.F2 && viewModel.SelectedTaskItem != null)
        {
            // Bearbeiten: Detailansicht öffnen und Titel fokussieren.
            viewModel.IsDetailsPanelEnabled = true;
            AufgabenDetailsView.FocusTitle();
            e.Handled = true;
        }
    }

    private void LoadWindowPosition()
    {
        _settings = _settingsRepository.Load();
        if (_settings is not null && _settings.MainViewWindowSettings is not null)
        {
            Left = _settings.MainViewWindowSettings.Left;
            Top = _settings.MainViewWindowSettings.Top;
            Width = _settings.MainViewWindowSettings.Width;
            Height = _settings.MainViewWindowSettings.Height;
            WindowState = _settings.MainViewWindowSettings.WindowState;
        }
        else
        {
            Left = 100;
            Top = 100;
            Width = 1420;
            Height = 860;
            WindowState = WindowState.Normal;
        }

        WindowPositionValidator.EnsureWindowIsVisible(this);
    }

    private void SaveWindowPosition()
    {
        if (_settings is null) throw new InvalidOperationException("Settings cannot be null when saving window position.");
        var windowPosition = _settings.MainViewWindowSettings ??= new WindowSettings();
        if (WindowState == WindowState.Minimized) WindowState = WindowState.Normal;
        if (WindowState == WindowState.Maximized)
        {
            windowPosition.Left = RestoreBounds.Left;
            windowPosition.Top = RestoreBounds.Top;
            windowPosition.Width = RestoreBounds.Width;
            windowPosition.Height = RestoreBounds.Height;
            windowPosition.WindowState = WindowState.Maximized;
        }
        else
        {
            windowPosition.Left = Left;
            windowPosition.Top = Top;
            windowPosition.Width = Width;
            windowPosition.Height = Height;
            windowPosition.WindowState = WindowState.Normal;
        }
        _settingsRepository.Save(_settings);
    }

    private void SetDatabasePaths()
    {
        if (!string.IsNullOrWhiteSpace(_dataDirectoryOverride))
        {
            var overridePath = _dataDirectoryOverride.Trim();
            if (!Directory.Exists(overridePath)) Directory.CreateDirectory(overridePath);

            _tasksDatabasePath = Path.Combine(overridePath, _tasksDatabaseFileName!);
            _settingsDatabasePath = Path.Combine(overridePath, _settingsDatabaseFileName!);
            return;
        }

        const string productName = "PSST!";
        const string productSubDirectory = "Aufgaben";
        if (!UseApplicationPathForDatabases())
        {
            _tasksDatabasePath = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                productName, productSubDirectory, _tasksDatabaseFileName!);
            _settingsDatabasePath = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                productName, productSubDirectory, _settingsDatabaseFileName!);
            var dbDirectory = Path.GetDirectoryName(_tasksDatabasePath);
            if (dbDirectory is not null && !Directory.Exists(dbDirectory))
                Directory.CreateDirectory(dbDirectory);
            return;
        }

        _settingsDatabasePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, _settingsDatabaseFileName!);
        _tasksDatabasePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, _tasksDatabaseFileName!);
    }

    private static void CreateDatabaseBackup(string dbPath, int backupCount)
    {
        if (!File.Exists(dbPath)) return;
        var backupDirectory = Path.Combine(Path.GetDirectoryName(dbPath) ?? string.Empty, "Backups");
        Directory.CreateDirectory(backupDirectory);
        var now = DateTime.Now.ToString("yyyyMMdd_HHmmss");
        var backupFileName = Path.Combine(backupDirectory,
            Path.GetFileNameWithoutExtension(dbPath) + "_" + now + ".db");
        File.Copy(dbPath, backupFileName, true);
        var backupFiles = Directory.GetFiles(backupDirectory, Path.GetFileNameWithoutExtension(dbPath) + "_*.db")
            .OrderBy(f => f).ToList();
        while (backupFiles.Count > backupCount)
        {
            File.Delete(backupFiles[0]);
            backupFiles.RemoveAt(0);
        }
    }

    private void TaskListViewModelUpdateAutoWidthsColumns(object? sender, EventArgs e)
    {
        var gridView = ListViewTasks.View as GridView;
        if (gridView is null) return;
        foreach (var column in gridView.Columns)
        {
            if (!double.IsNaN(column.Width)) continue;
            column.Width = column.ActualWidth;
            column.Width = double.NaN;
        }
    }

    private void GroupExpander_Loaded(object sender, RoutedEventArgs e) =>
        ApplyGroupExpansionState(sender as Expander);

    private void GroupExpander_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e) =>
        ApplyGroupExpansionState(sender as Expander);

    private void GroupExpander_Expanded(object sender, RoutedEventArgs e) =>
        StoreGroupExpansionState(sender as Expander, false);

    private void GroupExpander_Collapsed(object sender, RoutedEventArgs e) =>
        StoreGroupExpansionState(sender as Expander, true);

    private void ApplyGroupExpansionState(Expander? expander)
    {
        if (expander is null || DataContext is not TaskListViewModel viewModel) return;
        var groupName = GetGroupName(expander);
        if (groupName is null) return;
        _isApplyingGroupExpansionState = true;
        try
        {
            expander.IsExpanded = !viewModel.IsGroupCollapsed(groupName);
        }
        finally
        {
            _isApplyingGroupExpansionState = false;
        }
    }

    // The group expander's DataContext is the list's CollectionViewGroup; its name identifies the group.
    private static string? GetGroupName(Expander? expander) =>
        (expander?.DataContext as System.Windows.Data.CollectionViewGroup)?.Name?.ToString();

    private void StoreGroupExpansionState(Expander? expander, bool collapsed)
    {
        if (_isApplyingGroupExpansionState) return;
        if (expander is null || DataContext is not TaskListViewModel viewModel) return;
        viewModel.SetGroupCollapsed(GetGroupName(expander), collapsed);

        // Nach dem Auf- oder Zuklappen die automatischen Spaltenbreiten neu berechnen.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Loaded, new System.Action(() =>
            TaskListViewModelUpdateAutoWidthsColumns(this, EventArgs.Empty)));
    }

    private void TextBlock_MouseDown(object sender, MouseButtonEventArgs e)
    {
        // Versteckter Testfehler zum Prüfen der Fehleranzeige: mittlere Maustaste + linke Strg-Taste.
        if (e.ChangedButton == MouseButton.Middle && Keyboard.IsKeyDown(Key.LeftCtrl))
            throw new Exception("Test exception for unhandled exception view");
    }

    private void ButtonClearTagFilter_Click(object sender, RoutedEventArgs e)
    {
        if (DataContext is TaskListViewModel viewModel) viewModel.SelectedTagFilter = null;
    }

    private void TextBoxNewTaskTitle_GotFocus(object sender, RoutedEventArgs e)
    {
        if (DataContext is TaskListViewModel viewModel)
        {
            viewModel.NewTaskTitleHasFocus = true;
            viewModel.SelectedTaskItem = null;
        }
    }

    private void TextBoxNewTaskTitle_LostFocus(object sender, RoutedEventArgs e)
    {
        if (DataContext is TaskListViewModel viewModel) viewModel.NewTaskTitleHasFocus = false;
    }

    private bool UseApplicationPathForDatabases()
    {
        return Debugger.IsAttached ||
               File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Local.Databases"));
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // Restore-Ergebnis vor dem Autostart-Hinweis melden, damit nie zwei Dialoge stapeln.
        ReportBackupRestoreResult();
        if (DataContext is TaskListViewModel viewModel)
        {
            viewModel.ViewIsLoaded = true;
            var cleanedTitles = viewModel.CleanupOrphanedFollowUps();
            if (cleanedTitles.Count > 0)
            {
                var list = string.Join("\n", cleanedTitles.Select(t => "  • " + t));
                MessageBox.Show(
                    $"Es wurden {cleanedTitles.Count} verwaiste Folgeaufgabe(n) automatisch bereinigt:\n\n{list}",
                    "Datenbankbereinigung", MessageBoxButton.OK, MessageBoxImage.Information);
            }
        }
        
        if (_settings?.IsFirstStart == true)
        {
            _settings.IsFirstStart = false;
            _settingsRepository.Save(_settings);
            if (!AutostartHelper.IsEnabled)
            {
                var dialogResult = WpfMessageDialog.Show(
                    this,
                    "Automatisch starten",
                    "Mit Windows starten?",
                    "Soll die App automatisch mit Windows starten, damit Erinnerungen auch ohne manuelles Öffnen erscheinen?",
                    MessageDialogType.Question,
                    MessageDialogButtons.YesNo);
                if (dialogResult == MessageDialogResult.Yes) AutostartHelper.Enable();
            }
        }
        TextBoxNewTaskTitle.Focus();
        _updateService?.CheckAsync();
        ListViewTasks.AddHandler(ScrollViewer.ScrollChangedEvent, new ScrollChangedEventHandler(OnListViewScrollChanged));
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Loaded, new System.Action(() =>
            TaskListViewModelUpdateAutoWidthsColumns(this, EventArgs.Empty)));
    }

    private void ReportBackupRestoreResult()
    {
        var result = _backupRestoreResult;
        if (result is null || result.Outcome == BackupRestoreOutcome.NotRequested) return;
        if (result.Outcome == BackupRestoreOutcome.Restored)
        {
            var safetyNote = result.SafetyCopyPath is { } safetyCopyPath
                ? "\n\nDer bisherige Stand wurde als Sicherung abgelegt:\n" + Path.GetFileName(safetyCopyPath)
                : string.Empty;
            WpfMessageDialog.Show(this, "Backup wiederhergestellt", "Backup wiederhergestellt",
                "Der Aufgabenbestand wurde aus der gewählten Sicherung wiederhergestellt." + safetyNote,
                MessageDialogType.Information, MessageDialogButtons.Ok);
        }
        else
        {
            WpfMessageDialog.Show(this, "Fehler", "Wiederherstellung fehlgeschlagen",
                "Die vorgemerkte Sicherung konnte nicht wiederhergestellt werden:\n" + result.ErrorMessage +
                "\n\nDer bisherige Aufgabenbestand ist unverändert.",
                MessageDialogType.Error, MessageDialogButtons.Ok);
        }
    }

    private void OnListViewScrollChanged(object sender, ScrollChangedEventArgs e)
    {
        if (e.VerticalChange != 0)
            TaskListViewModelUpdateAutoWidthsColumns(this, EventArgs.Empty);
    }

    private void Window_PreviewKeyDown(object sender, KeyEventArgs e)
    {
        if (e.Key == Key.F1)
        {
            OpenHelp();
            e.Handled = true;
        }
        else if (e.Key == Key.N && Keyboard.Modifiers == ModifierKeys.Control)
        {
            TextBoxNewTaskTitle.Focus();
            e.Handled = true;
        }
        else if (e.Key == Key.F && Keyboard.Modifiers == ModifierKeys.Control)
        {
            TextBoxSearch.Focus();
            TextBoxSearch.SelectAll();
            e.Handled = true;
        }
        else if (e.Key == Key.Escape && TextBoxSearch.IsFocused)
        {
            if (DataContext is TaskListViewModel viewModel)
            {
                viewModel.SearchText = string.Empty;
                e.Handled = true;
            }
        }
        else if (e.Key == Key.T && Keyboard.Modifiers == (ModifierKeys.Control | ModifierKeys.Shift))
        {
            // Versteckter Test-Befehl (Strg+Umschalt+T): legt Testaufgaben an.
            if (DataContext is TaskListViewModel viewModel)
            {
                viewModel.CreateTestTasksCommand.Execute(null);
                e.Handled = true;
            }
        }
    }

    private void ButtonShowHelp_Click(object sender, RoutedEventArgs e)
    {
        OpenHelp();
    }

    private void OpenHelp()
    {
        var helpFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Anleitung.html");
        if (File.Exists(helpFilePath))
        {
            Process.Start(new ProcessStartInfo(helpFilePath) { UseShellExecute = true });
        }
        else
        {
            MessageBox.Show("Die Hilfedatei (Anleitung.html) wurde nicht gefunden.", "Hilfe",
                MessageBoxButton.OK, MessageBoxImage.Warning);
        }
    }

    protected override void OnClosing(CancelEventArgs e)
    {
        /* "Close" soll nicht beenden, sondern nur ausblenden, sodass die Anwendung weiterhin
         im Hintergrund läuft und Erinnerungen anzeigen kann. Zum tatsächlichen Beenden gibt
         es den Kontextmenü-Eintrag "Beenden" im Tray-Icon, der _isExiting setzt.
         */
        if (!_isExiting)
        {
            e.Cancel = true;
            SaveWindowPosition();
            Hide();
        }
        else
        {
            SaveWindowPosition();
            (_settingsRepository as IDisposable)?.Dispose();
            _trayIconManager?.Dispose();
            base.OnClosing(e);
        }
    }

    // Vom Tray-Menü angestoßenes Beenden: fragt je nach Einstellung vorher nach.
    private void RequestExitFromTray()
    {
        if (!IsVisible) Show();
        if (WindowState == WindowState.Minimized) WindowState = WindowState.Normal;
        Activate();

        var confirmed = true;
        if (_settings?.ShowExitConfirmation ?? true)
        {
            var doNotShowAgainOptions = new DoNotShowAgainOptions("Diese Abfrage nicht mehr anzeigen");
            var result = WpfMessageDialog.Show(
                this,
                "Beenden",
                "Anwendung beenden?",
                "Möchten Sie PSST! Aufgabenverwaltung wirklich beenden? Erinnerungen werden dann nicht mehr angezeigt.",
                MessageDialogType.Question, MessageDialogButtons.YesNo,
                doNotShowAgainOptions: doNotShowAgainOptions);

            confirmed = result == MessageDialogResult.Yes;
            if (doNotShowAgainOptions.IsChecked && _settings is not null)
            {
                _settings.ShowExitConfirmation = false;
                _settingsRepository.Save(_settings);
            }
        }

        if (!confirmed) return;
        _isExiting = true;
        Close();
    }
}
