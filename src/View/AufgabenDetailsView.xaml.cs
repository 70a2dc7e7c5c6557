/*
 * Code-behind for a task detail panel. It exposes the shown task, the full tag list, settings, a
 * follow-up chain and two follow-up commands to the XAML as dependency properties, and handles tag
 * entry, a reminder-time menu, recurrence editing and file drops. Tag input runs along one path:
 * typing in the tag box or focusing it rebuilds a ranked suggestion list in a popup, arrow keys
 * move through that list, and Enter, a click or the add button commit a tag to the current
 * TaskItem through CommitTag. Recurrence editing and each dropped file open modal dialogs owned by
 * the containing window, and results go back to TaskItem only when a dialog returns true.
 */
using Aufgaben.Base;
using Aufgaben.Model;
using Microsoft.Win32;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace Aufgaben.View
{
    /// <summary>
    /// Interaktionslogik für AufgabenDetailsView.xaml
    /// </summary>
    public partial class AufgabenDetailsView : PsUserControl
    {
        public static readonly DependencyProperty TaskItemProperty =
            DependencyProperty.Register(
            nameof(TaskItem),
            typeof(TaskItem),
            typeof(AufgabenDetailsView),
            new PropertyMetadata(null, OnTaskItemChanged));

        /// <summary>
        /// Source of tag suggestions; UpdateTagSuggestions treats null as an empty list.
        /// </summary>
        public static readonly DependencyProperty AllTagsProperty =
            DependencyProperty.Register(
                nameof(AllTags),
                typeof(IEnumerable<string>),
                typeof(AufgabenDetailsView),
                new PropertyMetadata(null));
        public static readonly DependencyProperty SettingsProperty =
            DependencyProperty.Register(
                nameof(Settings),
                typeof(Settings),
                typeof(AufgabenDetailsView),
                new PropertyMetadata(null));

        /// <summary>
        /// Registered without metadata, so this and the two command properties default to null and
        /// have no change callback.
        /// </summary>
        public static readonly DependencyProperty FollowUpChainProperty =
            DependencyProperty.Register(nameof(FollowUpChain), typeof(IEnumerable), typeof(AufgabenDetailsView));

        public static readonly DependencyProperty AddFollowUpForTaskCommandProperty =
            DependencyProperty.Register(nameof(AddFollowUpForTaskCommand), typeof(ICommand), typeof(AufgabenDetailsView));

        public static readonly DependencyProperty RemoveFollowUpForTaskCommandProperty =
            DependencyProperty.Register(nameof(RemoveFollowUpForTaskCommand), typeof(ICommand), typeof(AufgabenDetailsView));

        /// <summary>
        /// Caps the popup length; ranking happens before the cut, so the best matches are the ones
        /// kept.
        /// </summary>
        private const int MaxTagSuggestions = 20;

        /// <summary>
        /// Neither the old value nor the new one is inspected, so clearing TaskItem to null also
        /// resets the tab and closes the popup.
        /// </summary>
        private static void OnTaskItemChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is AufgabenDetailsView view)
            {
                view.TabControlDetails.SelectedIndex = 0;
                view.PopupTagSuggestions.IsOpen = false;
            }
        }

        public AufgabenDetailsView()
        {
            // Falls back to the system window brush when the resource is missing or is not a
            // Brush.
            PopupBackgroundBrush = Application.Current.Resources["ApplicationBackgroundBrush"] as Brush ?? SystemColors.WindowBrush;
            // Set before InitializeComponent: the XAML binds them by element name and they raise
            // no change notification.
            EditRecurrenceCommand = new RelayCommand(EditRecurrence);
            // Enum.GetValues yields the members sorted by underlying value, and that order is the
            // order of the choices.
            StatusOptions = Enum.GetValues(typeof(AufgabenStatus)).Cast<AufgabenStatus>().ToList();
            FollowUpOffsetUnits = Enum.GetValues(typeof(FollowUpOffsetUnit)).Cast<FollowUpOffsetUnit>().ToList();

            InitializeComponent();
        }

        public void FocusTitle()
        {
            // Selects the first tab before focusing the title box; SelectAll lets typing replace
            // the whole title.
            if(TabControlDetails.SelectedIndex != 0)
            {
                TabControlDetails.SelectedIndex = 0;
            }
            TextBoxTitle.Focus();
            TextBoxTitle.SelectAll();
        }

        public IDialogService? DialogService { get; set; }

        public ICommand EditRecurrenceCommand { get; set; }

        public Brush PopupBackgroundBrush { get; }

        public List<FollowUpOffsetUnit> FollowUpOffsetUnits { get; }

        public List<AufgabenStatus> StatusOptions { get; }

        public Settings? Settings
        {
            get { return (Settings)GetValue(SettingsProperty); }
            set { SetValue(SettingsProperty, value); }
        }

        public TaskItem? TaskItem
        {
            get { return (TaskItem)GetValue(TaskItemProperty); }
            set { SetValue(TaskItemProperty, value); }
        }

        public IEnumerable FollowUpChain
        {
            get { return (IEnumerable)GetValue(FollowUpChainProperty); }
            set { SetValue(FollowUpChainProperty, value); }
        }

        public ICommand AddFollowUpForTaskCommand
        {
            get { return (ICommand)GetValue(AddFollowUpForTaskCommandProperty); }
            set { SetValue(AddFollowUpForTaskCommandProperty, value); }
        }

        public ICommand RemoveFollowUpForTaskCommand
        {
            get { return (ICommand)GetValue(RemoveFollowUpForTaskCommandProperty); }
            set { SetValue(RemoveFollowUpForTaskCommandProperty, value); }
        }

        public IEnumerable<string>? AllTags
        {
            get { return (IEnumerable<string>)GetValue(AllTagsProperty); }
            set { SetValue(AllTagsProperty, value); }
        }

        private void ButtonAddTag_Click(object sender, RoutedEventArgs e)
        {
            AddTagFromInput();
        }

        private void TextBoxNewTag_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter prefers the highlighted suggestion while the popup is open and otherwise takes
            // the typed text. Escape is marked handled only when it actually closed the popup, so
            // otherwise it keeps routing.
            switch (e.Key)
            {
                case Key.Enter:
                    if (PopupTagSuggestions.IsOpen && ListBoxTagSuggestions.SelectedItem is string highlighted)
                    {
                        CommitTag(highlighted);
                    }
                    else
                    {
                        AddTagFromInput();
                    }
                    e.Handled = true;
                    break;
                case Key.Down:
                    MoveTagSuggestionSelection(1);
                    e.Handled = true;
                    break;
                case Key.Up:
                    MoveTagSuggestionSelection(-1);
                    e.Handled = true;
                    break;
                case Key.Escape:
                    if (PopupTagSuggestions.IsOpen)
                    {
                        PopupTagSuggestions.IsOpen = false;
                        e.Handled = true;
                    }
                    break;
            }
        }

        /// <summary>
        /// Fills the suggestions first if the popup is closed, then moves by delta, clamped to
        /// -1..Count-1. Example with 3 items: nothing selected (-1) plus Down gives 0; Up at 0
        /// gives -1, which clears the selection so Enter falls back to the typed text; Down at 2
        /// stays at 2.
        /// </summary>
        private void MoveTagSuggestionSelection(int delta)
        {
            if (!PopupTagSuggestions.IsOpen)
            {
                UpdateTagSuggestions();
            }
            if (ListBoxTagSuggestions.Items.Count == 0)
            {
                return;
            }
            int newIndex = Math.Clamp(ListBoxTagSuggestions.SelectedIndex + delta, -1, ListBoxTagSuggestions.Items.Count - 1);
            ListBoxTagSuggestions.SelectedIndex = newIndex;
            if (newIndex >= 0)
            {
                ListBoxTagSuggestions.ScrollIntoView(ListBoxTagSuggestions.SelectedItem);
            }
        }

        private void TextBoxNewTag_TextChanged(object sender, TextChangedEventArgs e)
        {
            UpdateTagSuggestions();
        }

        private void TextBoxNewTag_GotFocus(object sender, RoutedEventArgs e)
        {
            UpdateTagSuggestions();
        }

        private void ListBoxTagSuggestions_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // The click source may be an element inside the item template, so it is mapped to its
            // ListBoxItem. A click outside any item yields null and does nothing.
            var container = ItemsControl.ContainerFromElement(ListBoxTagSuggestions, e.OriginalSource as DependencyObject) as ListBoxItem;
            if ((container?.DataContext as string) is { } tag)
            {
                CommitTag(tag);
            }
        }

        /// <summary>
        /// Drops tags the task already has (case-insensitively). An empty query lists everything
        /// alphabetically. Otherwise only tags containing the query are kept, prefix matches first,
        /// then alphabetical: for "ar", Garten, Archiv, Arbeit becomes Arbeit, Archiv, Garten.
        /// </summary>
        private void UpdateTagSuggestions()
        {
            string query = TextBoxNewTag.Text.Trim();
            ObservableCollection<string>? existingTags = TaskItem?.Tags;
            IEnumerable<string> candidates = AllTags ?? Enumerable.Empty<string>();

            if (existingTags is not null && existingTags.Count > 0)
            {
                candidates = candidates.Where(tag => !existingTags.Contains(tag, StringComparer.OrdinalIgnoreCase));
            }

            candidates = string.IsNullOrEmpty(query)
                ? candidates.OrderBy(tag => tag, StringComparer.OrdinalIgnoreCase)
                : candidates.Where(tag => tag.Contains(query, StringComparison.OrdinalIgnoreCase))
                    .OrderByDescending(tag => tag.StartsWith(query, StringComparison.OrdinalIgnoreCase))
                    .ThenBy(tag => tag, StringComparer.OrdinalIgnoreCase);

            // ToList runs the deferred query once, so the list box and the count check see the
            // same items.
            List<string> suggestions = candidates.Take(MaxTagSuggestions).ToList();
            ListBoxTagSuggestions.ItemsSource = suggestions;
            // The popup opens only while the text box has focus, so a TextChanged raised while
            // focus is elsewhere fills the list without showing it.
            PopupTagSuggestions.IsOpen = suggestions.Count > 0 && TextBoxNewTag.IsFocused;
        }

        private void AddTagFromInput()
        {
            string candidate = TextBoxNewTag.Text.Trim();
            if (string.IsNullOrWhiteSpace(candidate))
            {
                return;
            }
            CommitTag(candidate);
        }

        /// <summary>
        /// Clearing the text raises TextChanged, which can reopen the popup, so closing the popup
        /// has to come after it. With no TaskItem the tag is dropped, but the text is still
        /// cleared.
        /// </summary>
        private void CommitTag(string tag)
        {
            TaskItem?.AddTag(tag);
            TextBoxNewTag.Text = string.Empty;
            PopupTagSuggestions.IsOpen = false;
            TextBoxNewTag.Focus();
        }

        private void ButtonRemoveTag_Click(object sender, RoutedEventArgs e)
        {
            // Reads the tag name from the button's Tag; a non-string Tag is ignored.
            if (sender is Button button && button.Tag is string tag)
            {
                TaskItem?.RemoveTag(tag);
            }
        }

        private void DateTimePickerContextMenu_MenuItem_Click(object sender, RoutedEventArgs e)
        {
            if (sender is MenuItem menuItem)
            {
                if (menuItem.Header is not null)
                {
                    // Parses the menu item header text as a TimeSpan and sets the picker's
                    // TimePart, which rebuilds the picker's Date.
                    this.DateTimePickerReminderDate.TimePart = TimeSpan.Parse(menuItem.Header.ToString());
                }
            }
        }

        /// <summary>
        /// Without a due date it stops with a warning, shown only if DialogService is set. The
        /// pattern's StartDate is set from the due date before the dialog opens.
        /// NotifyRecurrenceChanged runs only when the dialog is confirmed.
        /// </summary>
        private void EditRecurrence()
        {
            if (TaskItem != null)
            {
                if(!TaskItem.DueDate.HasValue)
                {
                    DialogService?.ShowWarningDialog("Bitte setzen Sie zuerst ein Fälligkeitsdatum für die Aufgabe, um eine Wiederholung zu erstellen.", "Fälligkeitsdatum erforderlich");
                    return;
                }
                EditRecurrencePatternView erv = new EditRecurrencePatternView
                {
                    Owner = Window.GetWindow(this)
                };

                if(TaskItem.DueDate.HasValue)
                {
                    TaskItem.RecurrencePattern.StartDate = TaskItem.DueDate.Value;
                }
                erv.RecurrencePattern = TaskItem.RecurrencePattern;
                if (erv.ShowDialog() == true)
                {
                    TaskItem.NotifyRecurrenceChanged();
                }
            }
        }

        private void OnDragOver(object sender, DragEventArgs e)
        {
            // Offers Copy only when a task is shown and the drag carries files; any other drag
            // gets None.
            if (TaskItem is not null && e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                e.Effects = DragDropEffects.Copy;
            }
            else
            {
                e.Effects = DragDropEffects.None;
            }
            e.Handled = true;
        }

        private void OnFileDrop(object sender, DragEventArgs e)
        {
            if (TaskItem is null || !e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                return;
            }

            // The GetDataPresent check above makes this FileDrop data a string array of paths.
            var files = (string[])e.Data.GetData(DataFormats.FileDrop);
            // Each path becomes its own Link, prefilled with the file name and full path, and gets
            // its own modal dialog. Cancelling skips only that file. A confirmed link switches to
            // the first tab and expands the links section.
            foreach (var filePath in files)
            {
                var link = new Link
                {
                    DisplayName = Path.GetFileName(filePath),
                    LinkTarget = filePath
                };

                EditLinkView editLinkView = new EditLinkView(link)
                {
                    Owner = Window.GetWindow(this)
                };
                       
                if (editLinkView.ShowDialog() == true && editLinkView.Link is not null)
                {
                    TaskItem.AddLink(editLinkView.Link);
                    TabControlDetails.SelectedIndex = 0;
                    ExpanderLinks.IsExpanded = true;
                }

            }
            e.Handled = true;
        }
    }
}
