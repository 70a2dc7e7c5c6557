/*
 * Gathers every dialog the application shows behind IDialogService. Questions, errors, information
 * and warnings go through WpfMessageDialog, while the other methods create a dedicated view
 * window, show it modally and hand back what the user chose. Most windows are owned by the window
 * passed to the constructor. The confirmation and the two name prompts are instead parented to
 * whichever application window is active at call time, falling back to that owner. View results
 * such as the import flag or an entered name are read only after ShowDialog has returned.
 */
using Aufgaben.Classes;
using Aufgaben.Model;
using PsWpfMessageDialog.Model;
using PsWpfMessageDialog.View;
using System.Windows;

namespace Aufgaben.View
{
    /// <summary>
    /// Stellt die Methoden zur Verfuegung, 
    /// um Ausgaben in einen Dialog darzustellen.
    /// </summary>
    public class DialogService : IDialogService
    {

        /// <summary>
        /// Fixed parent for most dialogs; it may be null, and then those windows are shown without
        /// an owner.
        /// </summary>
        private Window? _owner;
        public DialogService(Window? owner)
        {
            _owner = owner;
        }

        /// <summary>
        /// Returns true only when the result is Yes; No or any other result yields false.
        /// </summary>
        public bool ShowConfirmationDialog(string message, string heading)
        {
            return WpfMessageDialog.Show(
                ResolveActiveOwner(),
                "Frage",
                heading,
                message,
                MessageDialogType.Question,
                MessageDialogButtons.YesNo,
                null,
                null,
                null,
                "Details",
                null
                ) == MessageDialogResult.Yes;
        }

        /// <summary>
        /// Takes the first window of the running application that is currently active, so a
        /// question raised while, for example, the settings dialog is open is parented to that
        /// dialog. If there is no Application instance or no window is active, the constructor's
        /// owner is used.
        /// </summary>
        private Window? ResolveActiveOwner()
        {
            return System.Windows.Application.Current?
                       .Windows.OfType<Window>()
                       .FirstOrDefault(w => w.IsActive)
                   ?? _owner;
        }

        /// <summary>
        /// Unlike the confirmation, errors, information and warnings are always parented to the
        /// fixed owner, even when another dialog is active.
        /// </summary>
        public void ShowErrorDialog(string message, string heading)
        {
            WpfMessageDialog.Show(
                _owner,
                "Fehler",
                heading,
                message,
                MessageDialogType.Error,
                MessageDialogButtons.OK,
                null,
                null,
                null,
                "Details",
                null
                );
        }
        public void ShowInformationDialog(string message, string heading)
        {
            WpfMessageDialog.Show(
                 _owner,
                 "Information",
                 heading,
                 message,
                 MessageDialogType.Info,
                 MessageDialogButtons.OK,
                 null,
                 null,
                 null,
                 "Details",
                 null
                 );
        }

        /// <summary>Zeigt den Einstellungsdialog und gibt TasksImported zurück.</summary>
        public bool ShowSettingsDialog(ISettingsRepository repository, Settings settings, ITaskRepository taskRepository, UpdateService? updateService)
        {
            var view = new SettingsView { Owner = _owner };
            // The repositories, settings and optional update service must be handed over before
            // ShowDialog, because that call blocks until the window closes.
            view.SetRepository(repository, settings, taskRepository, updateService);
            view.ShowDialog();
            // Read after the window has closed and independent of the dialog result, so the flag
            // comes back however the user left the dialog.
            return view.TasksImported;
        }

        /// <summary>Zeigt den Info-Dialog.</summary>
        public void ShowAboutDialog(IEnumerable<TaskItem> tasks)
        {
            new AboutView(tasks) { Owner = _owner }.ShowDialog();
        }

        /// <summary>Zeigt den Tag-Manager-Dialog.</summary>
        public void ShowTagManagerDialog(Func<IEnumerable<(string Tag, int Count)>> getTagsWithCount, Action<string, string> renameTag, Action<string> deleteTag, Func<string, string> getTagColor, Action<string, string> setTagColor)
        {
            // The manager gets delegates instead of data, so it lists, renames, deletes and
            // colours tags through the caller's functions while it stays open.
            new TagManagerView(getTagsWithCount, renameTag, deleteTag, getTagColor, setTagColor) { Owner = _owner }.ShowDialog();
        }

        /// <summary>Zeigt den Tag-Namen-Dialog. Gibt null zurück wenn abgebrochen.</summary>
        public string? ShowTagNameDialog(int taskCount)
        {
            var view = new TagNameView(taskCount) { Owner = ResolveActiveOwner() };
            // ShowDialog returns a nullable bool; only an explicit true counts as confirmed, so
            // both false and null give null here.
            return view.ShowDialog() == true ? view.TagName : null;
        }

        /// <summary>Zeigt den Vorlagen-Namen-Dialog. Gibt null zurück wenn abgebrochen.</summary>
        public string? ShowTemplateNameDialog(string suggestedName, Func<string, bool> isNameTaken)
        {
            var view = new TemplateNameView(suggestedName, isNameTaken) { Owner = ResolveActiveOwner() };
            // isNameTaken goes to the view so that it can check entered names; as with tag names,
            // anything but a true result gives null.
            return view.ShowDialog() == true ? view.TemplateName : null;
        }

        /// <summary>Zeigt den Vorlagen-Manager-Dialog.</summary>
        public void ShowTemplateManagerDialog(Func<IEnumerable<TaskTemplate>> getTemplates, Action<TaskTemplate> createTaskFromTemplate, Action<TaskTemplate, string> renameTemplate, Action<TaskTemplate> deleteTemplate)
        {
            new TemplateManagerView(getTemplates, createTaskFromTemplate, renameTemplate, deleteTemplate) { Owner = _owner }.ShowDialog();
        }

        /// <summary>Zeigt den Testaufgaben-Optionen-Dialog. Gibt null zurueck wenn abgebrochen.</summary>
        public TestTaskOptions? ShowTestTaskOptionsDialog()
        {
            var view = new TestTaskOptionsView { Owner = _owner };
            // Options are read only when the dialog returned true; cancelling gives null.
            return view.ShowDialog() == true ? view.Options : null;
        }

        /// <summary>Zeigt den Update-Dialog.</summary>
        public void ShowUpdateDialog(UpdateService updateService)
        {
            new UpdateView(updateService) { Owner = _owner }.ShowDialog();
        }

        public void ShowWarningDialog(string message, string heading)
        {
            WpfMessageDialog.Show(
                _owner,
                "Warnung",
                heading,
                message,
                MessageDialogType.Warning,
                MessageDialogButtons.OK,
                null,
                null,
                null,
                "Details",
                null
                );
        }



    }
}
