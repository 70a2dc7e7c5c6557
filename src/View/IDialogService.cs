using System;
using System.Collections.Generic;
using Aufgaben.Classes;
using Aufgaben.Model;

namespace Aufgaben.View;

/// <summary>
/// Abstrahiert Benutzer-Dialoge (Ja/Nein-Bestätigungen, Informationen, Warnungen,
/// Einstellungen, Tag-Verwaltung, Vorlagen-Manager, Über-Dialog, Update-Prüfung),
/// damit ViewModels nicht direkt auf System.Windows.MessageBox angewiesen sind.
/// Tag and template dialogs receive callbacks rather than repositories, so reading and changing
/// data stays with the caller.
/// </summary>
public interface IDialogService
{
    void ShowErrorDialog(string message, string caption);

    void ShowWarningDialog(string message, string caption);

    void ShowInformationDialog(string message, string caption);

    bool ShowConfirmationDialog(string message, string caption);

    void ShowAboutDialog(IEnumerable<TaskItem> tasks);

    bool ShowSettingsDialog(ISettingsRepository repository, Settings settings, ITaskRepository taskRepository, UpdateService? updateService);

    /// <summary>
    /// Tag operations arrive as callbacks, so the dialog never touches the repository;
    /// getTagsWithCount is a function so counts can be read again after rename or delete.
    /// </summary>
    void ShowTagManagerDialog(
        Func<IEnumerable<(string Tag, int Count)>> getTagsWithCount,
        Action<string, string> renameTag,
        Action<string> deleteTag,
        Func<string, string> getTagColor,
        Action<string, string> setTagColor);

    /// <summary>
    /// Returns null when no tag is entered; taskCount is the number of tasks the tag will apply to.
    /// </summary>
    string? ShowTagNameDialog(int taskCount);

    /// <summary>
    /// Returns null when no name is chosen; isNameTaken lets the dialog reject duplicate template
    /// names before returning.
    /// </summary>
    string? ShowTemplateNameDialog(string suggestedName, Func<string, bool> isNameTaken);

    void ShowTemplateManagerDialog(
        Func<IEnumerable<TaskTemplate>> getTemplates,
        Action<TaskTemplate> createTaskFromTemplate,
        Action<TaskTemplate, string> renameTemplate,
        Action<TaskTemplate> deleteTemplate);

    TestTaskOptions? ShowTestTaskOptionsDialog();

    void ShowUpdateDialog(UpdateService updateService);
}
