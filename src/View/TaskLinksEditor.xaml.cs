/*
 * Code-behind for a WPF user control that edits the links of the TaskItem given through its
 * dependency property. The control changes the list only through TaskItem methods (AddLink,
 * RemoveLink, MoveLink, NotifyLinkChanged) and never edits the Links collection directly. Commands
 * act on SelectedLink, and the delete button in each row acts on the link in its Tag. Links are
 * added or edited in modal EditLinkView dialogs and can be reordered with the up/down commands or
 * by drag-and-drop. Opening a link starts its target through the shell and may move the task to
 * Aktiv or complete it.
 */
using Aufgaben.Base;
using Aufgaben.Model;
using PsWpfMessageDialog.Core;
using PsWpfMessageDialog.Dialogs;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Aufgaben.View
{
    /// <summary>
    /// Bearbeitungs-Editor fuer Links einer Aufgabe.
    /// Enthaelt die ListView, Neu/Loeschen-Buttons und die Sortierbuttons.
    /// </summary>
    public partial class TaskLinksEditor : PsUserControl
    {
        /// <summary>
        /// Task whose Links are shown and changed; while it is null, adding, moving and dropping do
        /// nothing.
        /// </summary>
        public static readonly DependencyProperty TaskItemProperty =
            DependencyProperty.Register(
                nameof(TaskItem),
                typeof(TaskItem),
                typeof(TaskLinksEditor),
                new PropertyMetadata(null));

        /// <summary>
        /// Supplies FinishTaskOnLinkClick for OpenLink; when it is null, opening links never
        /// completes the task.
        /// </summary>
        public static readonly DependencyProperty SettingsProperty =
            DependencyProperty.Register(
                nameof(Settings),
                typeof(Settings),
                typeof(TaskLinksEditor),
                new PropertyMetadata(null));

        private Link? _selectedLink;
        /// <summary>
        /// Pointer position at the last single left-button press, taken relative to the window so
        /// later move positions can be compared with it.
        /// </summary>
        private Point _dragStartPoint;
        /// <summary>
        /// Item under the pointer at that press; a non-null value arms a drag, and it is reset as
        /// soon as a drag starts.
        /// </summary>
        private object? _dragItem;

        public TaskLinksEditor()
        {
            // Set before InitializeComponent: the XAML binds them by element name and they raise
            // no change notification.
            OpenLinkCommand = new RelayCommand<Link?>(OpenLink);
            EditLinkCommand = new RelayCommand(EditLink);
            DeleteLinkCommand = new RelayCommand(DeleteLink);
            // The second argument decides whether the command may run: with three links and the
            // first one selected, up is refused and down is allowed.
            MoveLinkUpCommand = new RelayCommand(MoveLinkUp, CanMoveLinkUp);
            MoveLinkDownCommand = new RelayCommand(MoveLinkDown, CanMoveLinkDown);

            InitializeComponent();
        }

        public TaskItem? TaskItem
        {
            get => (TaskItem?)GetValue(TaskItemProperty);
            set => SetValue(TaskItemProperty, value);
        }

        public Settings? Settings
        {
            get => (Settings?)GetValue(SettingsProperty);
            set => SetValue(SettingsProperty, value);
        }

        public Link? SelectedLink
        {
            get => _selectedLink;
            set => SetProperty(ref _selectedLink, value);
        }

        public ICommand OpenLinkCommand { get; }
        public ICommand EditLinkCommand { get; }
        public ICommand DeleteLinkCommand { get; }
        public ICommand MoveLinkUpCommand { get; }
        public ICommand MoveLinkDownCommand { get; }

        /// <summary>
        /// Returns null while the control is not inside a window; the callers then compare null
        /// with true, get false and delete nothing.
        /// </summary>
        private IDialogService? GetDialogService()
        {
            var window = Window.GetWindow(this);
            return window is null
                ? null
                : new DialogService(window);
        }

        private void ButtonNeuerLink_Click(object sender, RoutedEventArgs e)
        {
            if (TaskItem is null)
            {
                return;
            }

            var editView = new EditLinkView
            {
                Owner = Window.GetWindow(this)
            };

            // ShowDialog returns bool?, so only an explicit true counts as confirmation; cancel or
            // close leaves the list unchanged.
            if (editView.ShowDialog() == true && editView.Link is not null)
            {
                TaskItem.AddLink(editView.Link);
                SelectedLink = editView.Link;
            }
        }

        /// <summary>
        /// Handles the delete button inside a row: the row's Link arrives through the button's Tag,
        /// so the link in that row is removed whether or not it is selected.
        /// </summary>
        private void ButtonRemoveLink_Click(object sender, RoutedEventArgs e)
        {
            if (sender is Button button && button.Tag is Link link)
            {
                var dialogService = GetDialogService();
                if (dialogService?.ShowConfirmationDialog(
                    $"Soll der Link '{link.DisplayName}' wirklich gelöscht werden?", 
                    "Link löschen") == true)
                {
                    TaskItem?.RemoveLink(link);
                }
            }
        }

        /// <summary>
        /// The dialog's result is copied into the instance already in Links with UpdateFrom instead
        /// of replacing it, so the link keeps its index and selection.
        /// </summary>
        private void EditLink()
        {
            if (SelectedLink is not null)
            {
                var editView = new EditLinkView(SelectedLink)
                {
                    Owner = Window.GetWindow(this)
                };

                if (editView.ShowDialog() == true && editView.Link is not null)
                {
                    SelectedLink.UpdateFrom(editView.Link);
                    TaskItem?.NotifyLinkChanged();
                }
            }
        }

        private void DeleteLink()
        {
            if (SelectedLink is not null)
            {
                var dialogService = GetDialogService();
                if (dialogService?.ShowConfirmationDialog(
                    $"Soll der Link '{SelectedLink.DisplayName}' wirklich gelöscht werden?", 
                    "Link löschen") == true)
                {
                    TaskItem?.RemoveLink(SelectedLink);
                }
            }
        }

        private void OpenLink(Link? link)
        {
            // UseShellExecute lets the operating system choose the handler for a URL or file path;
            // a null or empty target does nothing.
            if (link is not null && !string.IsNullOrEmpty(link.LinkTarget))
            {
                try
                {
                    System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo
                    {
                        FileName = link.LinkTarget,
                        UseShellExecute = true
                    });

                    // Set only after Process.Start returned without throwing, so a failed start
                    // leaves both the link and the task status untouched.
                    link.IsOpened = true;

                    if (TaskItem?.Status == AufgabenStatus.Neu)
                    {
                        TaskItem.Status = AufgabenStatus.Aktiv;
                    }

                    // Completion needs the setting to be on, no open steps and every link opened:
                    // with two links where the first was opened earlier, clicking the second
                    // completes the task.
                    if (Settings?.FinishTaskOnLinkClick == true && TaskItem?.HasOpenSteps != true && TaskItem?.AllLinksOpened == true)
                    {
                        TaskItem.CompleteTask();
                    }
                }
                catch (Exception ex)
                {
                    // Any exception from starting the target is shown in a message box instead of
                    // propagating to the caller.
                    MessageBox.Show($"Fehler beim Öffnen des Links: {ex.Message}", "Fehler", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
        }

        private bool CanMoveLinkUp()
        {
            return TaskItem is not null && SelectedLink is not null && TaskItem.Links.IndexOf(SelectedLink) > 0;
        }

        private bool CanMoveLinkDown()
        {
            if (TaskItem is null || SelectedLink is null)
            {
                return false;
            }

            // IndexOf gives -1 when the selected link is no longer in Links, which disables moving
            // down here and, through the > 0 test, moving up.
            var currentIndex = TaskItem.Links.IndexOf(SelectedLink);
            return currentIndex >= 0 && currentIndex < TaskItem.Links.Count - 1;
        }

        private void MoveLinkUp()
        {
            if (TaskItem is not null && SelectedLink is not null)
            {
                // The reference is saved first so that SelectedLink can be set back to the same
                // link after the move.
                var linkToMove = SelectedLink;
                var currentIndex = TaskItem.Links.IndexOf(linkToMove);
                if (currentIndex > 0)
                {
                    TaskItem.MoveLink(currentIndex, currentIndex - 1);
                    SelectedLink = linkToMove;
                    // Makes WPF query CanExecute again, so that moving a link to index 0 at once
                    // disables the up command.
                    CommandManager.InvalidateRequerySuggested();
                }
            }
        }

        private void MoveLinkDown()
        {
            if (TaskItem is not null && SelectedLink is not null)
            {
                var linkToMove = SelectedLink;
                var currentIndex = TaskItem.Links.IndexOf(linkToMove);
                if (currentIndex >= 0 && currentIndex < TaskItem.Links.Count - 1)
                {
                    TaskItem.MoveLink(currentIndex, currentIndex + 1);
                    SelectedLink = linkToMove;
                    CommandManager.InvalidateRequerySuggested();
                }
            }
        }

        /// <summary>
        /// A double click on a row selects its link and opens the editor; a single press records
        /// where a drag could start, and on which item.
        /// </summary>
        private void ReorderListView_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var listView = (ListView)sender;
            if (e.ClickCount == 2)
            {
                var clickedItem = GetItemDataFromPoint(listView, e.GetPosition(listView));
                if (clickedItem is Link link)
                {
                    SelectedLink = link;
                    e.Handled = true;
                    // The event is marked handled so the list view does not process the double
                    // click; EditLink is queued so that the modal dialog opens after this input
                    // event has finished.
                    Dispatcher.BeginInvoke(new Action(EditLink));
                }

                return;
            }

            _dragStartPoint = e.GetPosition(null);
            _dragItem = GetItemDataFromPoint(listView, e.GetPosition(listView));
        }

        private void ReorderListView_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            if (e.LeftButton != MouseButtonState.Pressed || _dragItem is null)
            {
                return;
            }

            var position = e.GetPosition(null);
            // The drag is cancelled only while both axes stay under their system minimum: a move
            // of 5 pixels sideways starts it when the horizontal minimum is 4.
            if (Math.Abs(position.X - _dragStartPoint.X) < SystemParameters.MinimumHorizontalDragDistance &&
                Math.Abs(position.Y - _dragStartPoint.Y) < SystemParameters.MinimumVerticalDragDistance)
            {
                return;
            }

            var listView = (ListView)sender;
            var dragItem = _dragItem;
            // Cleared before DoDragDrop, which runs until the drop ends, so that later move events
            // cannot start a second drag.
            _dragItem = null;

            // The data format is the item's runtime type, which DragOver and Drop look up as
            // typeof(Link).
            DragDrop.DoDragDrop(listView, new DataObject(dragItem.GetType(), dragItem), DragDropEffects.Move);
        }

        private void ReorderListView_DragOver(object sender, DragEventArgs e)
        {
            e.Effects = e.Data.GetDataPresent(typeof(Link)) ? DragDropEffects.Move : DragDropEffects.None;
            e.Handled = true;
        }

        /// <summary>
        /// Moves the dragged link to the index of the row it lands on, or to the last index when it
        /// is dropped on empty space; with A, B, C and A dropped on C, oldIndex is 0 and newIndex
        /// is 2.
        /// </summary>
        private void ReorderListView_Drop(object sender, DragEventArgs e)
        {
            var listView = (ListView)sender;
            if (TaskItem is null || !e.Data.GetDataPresent(typeof(Link)))
            {
                e.Handled = true;
                return;
            }

            var link = (Link)e.Data.GetData(typeof(Link))!;
            var targetItem = GetItemDataFromPoint(listView, e.GetPosition(listView));
            var targetLink = targetItem as Link;

            var oldIndex = TaskItem.Links.IndexOf(link);
            var newIndex = targetLink is not null
                ? TaskItem.Links.IndexOf(targetLink)
                : TaskItem.Links.Count - 1;

            // oldIndex is -1 for a link that is not in this task, and newIndex is -1 when Links is
            // empty; in both cases nothing moves.
            if (oldIndex >= 0 && newIndex >= 0)
            {
                TaskItem.MoveLink(oldIndex, newIndex);
                SelectedLink = link;
            }

            e.Handled = true;
        }

        /// <summary>
        /// Hit-tests the point and walks up the visual tree to the ListViewItem container, then
        /// returns its DataContext; returns null over headers, empty space or nothing.
        /// </summary>
        private static object? GetItemDataFromPoint(ListView listView, Point point)
        {
            var element = listView.InputHitTest(point) as DependencyObject;

            while (element is not null && element is not ListViewItem)
            {
                element = System.Windows.Media.VisualTreeHelper.GetParent(element);
            }

            return element is ListViewItem item
                ? item.DataContext
                : null;
        }
    }
}
