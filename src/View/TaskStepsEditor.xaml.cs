/*
 * Code-behind for a WPF user control that edits the steps of the bound TaskItem through its
 * AddStep, RemoveStep, MoveStep and NotifyStepsChanged methods. Commands act on SelectedStep,
 * while each row's delete button acts on the step in its Tag. New steps come either from an
 * EditStepView dialog or from the quick-entry text box on Enter. The list view opens the editor on
 * a double click, and reorders steps by drag-and-drop once the pointer passes the system drag
 * distance.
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
    /// Bearbeitungs-Editor fuer Schritte einer Aufgabe.
    /// Enthaelt die ListView, Neu/Loeschen-Buttons, das Schnellerfassung-TextBox und die Sortierbuttons.
    /// </summary>
    public partial class TaskStepsEditor : PsUserControl
    {
        /// <summary>
        /// Task whose Steps are edited; while it is null, adding, quick entry, moving and dropping
        /// are skipped.
        /// </summary>
        public static readonly DependencyProperty TaskItemProperty =
            DependencyProperty.Register(
                nameof(TaskItem),
                typeof(TaskItem),
                typeof(TaskStepsEditor),
                new PropertyMetadata(null));

        private TaskStep? _selectedStep;
        private Point _dragStartPoint;
        /// <summary>
        /// Step data under the pointer at the last single press; a non-null value allows a drag,
        /// and it is reset when that drag begins.
        /// </summary>
        private object? _dragItem;

        public TaskStepsEditor()
        {
            // Set before InitializeComponent: the XAML binds them by element name and they raise
            // no change notification.
            EditStepCommand = new RelayCommand(EditStep);
            DeleteStepCommand = new RelayCommand(DeleteStep);
            // Enablement of the move commands depends on the selected step's index: the first step
            // cannot move up, and the last step cannot move down.
            MoveStepUpCommand = new RelayCommand(MoveStepUp, CanMoveStepUp);
            MoveStepDownCommand = new RelayCommand(MoveStepDown, CanMoveStepDown);

            InitializeComponent();
        }

        public TaskItem? TaskItem
        {
            get => (TaskItem?)GetValue(TaskItemProperty);
            set => SetValue(TaskItemProperty, value);
        }

        public TaskStep? SelectedStep
        {
            get => _selectedStep;
            set => SetProperty(ref _selectedStep, value);
        }

        public ICommand EditStepCommand { get; }
        public ICommand DeleteStepCommand { get; }
        public ICommand MoveStepUpCommand { get; }
        public ICommand MoveStepDownCommand { get; }

        /// <summary>
        /// Null when the control has no window yet, so that the confirmations below evaluate to
        /// false and nothing is removed.
        /// </summary>
        private IDialogService? GetDialogService()
        {
            var window = Window.GetWindow(this);
            return window is null
                ? null
                : new DialogService(window);
        }

        private void ButtonNeuerStep_Click(object sender, RoutedEventArgs e)
        {
            if (TaskItem is null)
            {
                return;
            }

            var editView = new EditStepView
            {
                Owner = Window.GetWindow(this)
            };

            // Only a dialog closed with true that returns a step adds it; the new step is then
            // selected.
            if (editView.ShowDialog() == true && editView.TaskStep is not null)
            {
                TaskItem.AddStep(editView.TaskStep);
                SelectedStep = editView.TaskStep;
            }
        }

        private void ButtonRemoveStep_Click(object sender, RoutedEventArgs e)
        {
            // The step comes from the clicked button's Tag, so this removes the row's step even
            // when a different step is selected.
            if (sender is Button button && button.Tag is TaskStep step)
            {
                var dialogService = GetDialogService();
                if (dialogService?.ShowConfirmationDialog(
                    $"Soll der Schritt '{step.Title}' wirklich gelöscht werden?", 
                    "Schritt löschen") == true)
                {
                    TaskItem?.RemoveStep(step);
                }
            }
        }

        private void TextBoxQuickStep_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // Trimmed, so "  Call back  " becomes the title "Call back"; whitespace-only input
                // adds nothing and keeps the text box contents.
                var title = TextBoxQuickStep.Text.Trim();
                if (!string.IsNullOrWhiteSpace(title) && TaskItem is not null)
                {
                    var newStep = new TaskStep
                    {
                        Title = title
                    };

                    TaskItem.AddStep(newStep);
                    SelectedStep = newStep;
                    TextBoxQuickStep.Text = string.Empty;
                }

                // Enter is marked handled even when nothing was added, so the key press goes no
                // further up the element tree.
                e.Handled = true;
            }
        }

        private void EditStep()
        {
            if (SelectedStep is not null)
            {
                var editView = new EditStepView(SelectedStep)
                {
                    Owner = Window.GetWindow(this)
                };

                if (editView.ShowDialog() == true && editView.TaskStep is not null)
                {
                    // The edited values are copied into the existing step so that its position in
                    // Steps and the selection survive; the task is then told its steps changed.
                    SelectedStep.UpdateFrom(editView.TaskStep);
                    TaskItem?.NotifyStepsChanged();
                }
            }
        }

        private void DeleteStep()
        {
            if (SelectedStep is not null)
            {
                var dialogService = GetDialogService();
                if (dialogService?.ShowConfirmationDialog(
                    $"Soll der Schritt '{SelectedStep.Title}' wirklich gelöscht werden?", 
                    "Schritt löschen") == true)
                {
                    TaskItem?.RemoveStep(SelectedStep);
                }
            }
        }

        private bool CanMoveStepUp()
        {
            return TaskItem is not null && SelectedStep is not null && TaskItem.Steps.IndexOf(SelectedStep) > 0;
        }

        private bool CanMoveStepDown()
        {
            if (TaskItem is null || SelectedStep is null)
            {
                return false;
            }

            // A step no longer in Steps gives -1 and so cannot be moved down.
            var currentIndex = TaskItem.Steps.IndexOf(SelectedStep);
            return currentIndex >= 0 && currentIndex < TaskItem.Steps.Count - 1;
        }

        private void MoveStepUp()
        {
            if (TaskItem is not null && SelectedStep is not null)
            {
                // Saving the step before the move lets the selection be restored to the same
                // object afterwards.
                var stepToMove = SelectedStep;
                var currentIndex = TaskItem.Steps.IndexOf(stepToMove);
                if (currentIndex > 0)
                {
                    TaskItem.MoveStep(currentIndex, currentIndex - 1);
                    SelectedStep = stepToMove;
                    // Re-queries CanExecute at once, so moving a step to the last index disables
                    // moving down.
                    CommandManager.InvalidateRequerySuggested();
                }
            }
        }

        private void MoveStepDown()
        {
            if (TaskItem is not null && SelectedStep is not null)
            {
                var stepToMove = SelectedStep;
                var currentIndex = TaskItem.Steps.IndexOf(stepToMove);
                if (currentIndex >= 0 && currentIndex < TaskItem.Steps.Count - 1)
                {
                    TaskItem.MoveStep(currentIndex, currentIndex + 1);
                    SelectedStep = stepToMove;
                    CommandManager.InvalidateRequerySuggested();
                }
            }
        }

        private void ReorderListView_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var listView = (ListView)sender;
            // A double click on a step selects it and opens the editor; a double click on empty
            // space returns without arming a drag.
            if (e.ClickCount == 2)
            {
                var clickedItem = GetItemDataFromPoint(listView, e.GetPosition(listView));
                if (clickedItem is TaskStep step)
                {
                    SelectedStep = step;
                    e.Handled = true;
                    // Queued on the dispatcher so that the modal dialog opens only after the
                    // handled mouse event has finished.
                    Dispatcher.BeginInvoke(new Action(EditStep));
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
            // Both distances must stay below the system minimum for the press to count as a click
            // rather than a drag.
            if (Math.Abs(position.X - _dragStartPoint.X) < SystemParameters.MinimumHorizontalDragDistance &&
                Math.Abs(position.Y - _dragStartPoint.Y) < SystemParameters.MinimumVerticalDragDistance)
            {
                return;
            }

            var listView = (ListView)sender;
            var dragItem = _dragItem;
            // Cleared before DoDragDrop so that move events arriving during or after this drag do
            // not start another one.
            _dragItem = null;

            DragDrop.DoDragDrop(listView, new DataObject(dragItem.GetType(), dragItem), DragDropEffects.Move);
        }

        private void ReorderListView_DragOver(object sender, DragEventArgs e)
        {
            e.Effects = e.Data.GetDataPresent(typeof(TaskStep)) ? DragDropEffects.Move : DragDropEffects.None;
            e.Handled = true;
        }

        /// <summary>
        /// Dropping on a row takes that row's index as the target, and dropping below the rows
        /// takes the last index; for steps A, B, C with C dropped on A, oldIndex is 2 and newIndex
        /// is 0.
        /// </summary>
        private void ReorderListView_Drop(object sender, DragEventArgs e)
        {
            var listView = (ListView)sender;
            if (TaskItem is null || !e.Data.GetDataPresent(typeof(TaskStep)))
            {
                e.Handled = true;
                return;
            }

            var step = (TaskStep)e.Data.GetData(typeof(TaskStep))!;
            var position = e.GetPosition(listView);
            var targetItem = GetItemDataFromPoint(listView, position);
            var targetStep = targetItem as TaskStep;

            var oldIndex = TaskItem.Steps.IndexOf(step);
            var newIndex = targetStep is not null
                ? TaskItem.Steps.IndexOf(targetStep)
                : TaskItem.Steps.Count - 1;

            // A step from another task gives oldIndex -1, and an empty Steps list gives newIndex
            // -1; either case leaves the order unchanged.
            if (oldIndex >= 0 && newIndex >= 0)
            {
                TaskItem.MoveStep(oldIndex, newIndex);
                SelectedStep = step;
            }

            e.Handled = true;
        }

        /// <summary>
        /// Walks from the hit element up to its ListViewItem and returns the bound step, or null
        /// when the point is over no row.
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
