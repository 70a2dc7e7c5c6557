using System;
using System.Collections.Generic;
using Aufgaben.Classes;
using Aufgaben.Model;

namespace Aufgaben.View;

/// <summary>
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

    bool ShowSettingsDialog(ISettingsRepository repository, Settings settings, ITaskRepository taskRepository, UpdateService updateService);

    void ShowTagManagerDialog(
        Func<IEnumerable<(string Name, int Count)>> getTagsWithCount,
        Action<string, string> renameTag,
        Action<string> deleteTag,
        Func<string, string> getTagColor,
        Action<string, string> setTagColor);

    /// <summary>
    /// Nullable result: null means no name came back.
    /// </summary>
    string? ShowTagNameDialog(int taskCount);

    /// <summary>
    /// isNameTaken lets the dialog test a candidate name before returning it.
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
