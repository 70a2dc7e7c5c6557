/*
 * Window for managing task templates: the user can list them, create a task from one, rename one
 * or delete one. Every read and change goes through the delegates given to the constructor, so the
 * window stores no templates of its own. _selectedTemplate follows the list's selection and guards
 * every operation, and PanelOperations is enabled only while it is set. Creating a task closes the
 * window, while rename and delete reload the list in place.
 */
using Aufgaben.Model;
using Aufgaben.View.Util;
using PsWpfMessageDialog.Model;
using PsWpfMessageDialog.View;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Aufgaben.View
{
    /// <summary>
    /// Lets the user manage all available task templates: listing them,
    /// creating a task from a template, renaming and deleting.
    /// </summary>
    public partial class TemplateManagerView : Window
    {
        /// <summary>
        /// Called on every refresh and again for each rename check, so the window always works from
        /// the latest data the caller provides.
        /// </summary>
        private readonly Func<IEnumerable<TaskTemplate>> _getTemplates;
        private readonly Action<TaskTemplate> _createTaskFromTemplate;
        private readonly Action<TaskTemplate, string> _renameTemplate;
        private readonly Action<TaskTemplate> _deleteTemplate;

        /// <summary>
        /// Null whenever nothing is selected. The SelectionChanged handler sets it and
        /// ClearSelection resets it.
        /// </summary>
        private TaskTemplate? _selectedTemplate;


        public TemplateManagerView(Func<IEnumerable<TaskTemplate>> getTemplates,
                                   Action<TaskTemplate> createTaskFromTemplate,
                                   Action<TaskTemplate, string> renameTemplate,
                                   Action<TaskTemplate> deleteTemplate )
        {
            _getTemplates = getTemplates;
            _createTaskFromTemplate = createTaskFromTemplate;
            _renameTemplate = renameTemplate;
            _deleteTemplate = deleteTemplate;

            InitializeComponent();
            // Runs after InitializeComponent because it uses the named controls.
            RefreshTemplateList();
        }


        private void RefreshTemplateList()
        {
            // Read first because replacing ItemsSource drops the list's selection, and the
            // SelectionChanged handler then calls ClearSelection.
            TaskTemplate? previouslySelected = _selectedTemplate;

            List<TaskTemplate> templates = _getTemplates().ToList();
            ListViewTemplates.ItemsSource = templates;
            TextEmptyHint.Visibility = templates.Count == 0 ? Visibility.Visible : Visibility.Collapsed;

            if (previouslySelected != null)
            {
                // Matching by TemplateId rather than by reference selects the template again even
                // when the getter returns a new object for it, for example after a rename.
                TaskTemplate? stillThere = templates.FirstOrDefault(t => t.TemplateId == previouslySelected.TemplateId);
                if (stillThere != null) { ListViewTemplates.SelectedItem = stillThere; }
                else { ClearSelection(); }
            }
        }

        private void ListViewTemplates_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // A missing or non-template selection, such as after ItemsSource is replaced, resets
            // the selection state and disables the operations.
            if (ListViewTemplates.SelectedItem is not TaskTemplate tpl) { ClearSelection(); return; }

            _selectedTemplate = tpl;
            TextSelectedTemplate.Text = $"Ausgewählte Vorlage: „{tpl.Name}“";
            // Fills the rename box with the current name so the user edits it rather than retyping
            // it.
            TextBoxNewName.Text = tpl.Name;
            PanelOperations.IsEnabled = true;
        }

        private void ClearSelection()
        {
            _selectedTemplate = null;
            PanelOperations.IsEnabled = false;
            TextSelectedTemplate.Text = string.Empty;
        }

        private void ListViewTemplates_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Reuses the create path, so a double-click on a template creates a task and closes
            // the window.
            if (_selectedTemplate != null) { ButtonCreateTask_Click(sender, new RoutedEventArgs()); }
        }

        private void ButtonCreateTask_Click(object sender, RoutedEventArgs e)
        {
            if (_selectedTemplate == null) { return; }
            _createTaskFromTemplate(_selectedTemplate);
            Close();
        }

        private void ButtonRename_Click(object sender, RoutedEventArgs e)
        {
            if (_selectedTemplate == null) { return; }
            string newName = TextBoxNewName.Text.Trim();
            if (string.IsNullOrWhiteSpace(newName)) { return; }                                          // nothing entered, keep the name
            if (newName.Equals(_selectedTemplate.Name, StringComparison.OrdinalIgnoreCase)) { return; } // unchanged, nothing to do
            // Both comparisons ignore case. Changing "Einkauf" to "einkauf" therefore counts as
            // unchanged, and renaming to "b" while another template is named "B" is refused. The
            // template being renamed is excluded from the clash check.
            if (_getTemplates().Any(t => t.TemplateId != _selectedTemplate.TemplateId
                                      && t.Name.Equals(newName, StringComparison.OrdinalIgnoreCase)))
            {
                WpfMessageDialog.Show(this, "Hinweis", "Name bereits vergeben",
                                      $"Es gibt bereits eine Vorlage mit dem Namen „{newName}“.");
                return;
            }

            _renameTemplate(_selectedTemplate, newName);
            // The refresh selects the renamed template again by its id.
            RefreshTemplateList();
        }

        private void TextBoxNewName_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter goes through the same checks as the rename button.
            if (e.Key == Key.Enter) { ButtonRename_Click(sender, new RoutedEventArgs()); }
        }

        private void ButtonDelete_Click(object sender, RoutedEventArgs e)
        {
            if (_selectedTemplate == null) { return; }

            MessageDialogResult result = WpfMessageDialog.Show(this, "Bestätigung", "Vorlage löschen",
                                                               $"Die Vorlage „{_selectedTemplate.Name}“ wirklich löschen?\n\nBereits daraus erstellte Aufgaben bleiben erhalten.",
                                                               MessageDialogType.Question, MessageDialogButtons.YesNo);
            // Only an explicit Yes deletes; any other answer leaves the template in place.
            if (result != MessageDialogResult.Yes) { return; }

            _deleteTemplate(_selectedTemplate);
            // Cleared before the refresh so that it does not try to select the deleted template
            // again.
            _selectedTemplate = null;
            ClearSelection();
            RefreshTemplateList();
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
