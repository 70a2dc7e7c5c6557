/*
 * Keeps every task from the repository in one observable collection and shows it through a
 * filtered, grouped and sorted ICollectionView, turning UI commands into repository writes. Each
 * held task is subscribed to OnTaskItemPropertyChanged, which saves edits either at once or
 * through a 500 ms debounce timer. The same handler reacts to status changes by activating
 * follow-ups, creating the next recurrence and deleting finished tasks. Follow-ups form chains
 * through FollowUpTaskId and stay hidden, and out of tag lists and counts, while pending. Quick
 * filter, sort order, grouping and collapsed groups are stored in Settings, and deleted tasks stay
 * in an undo buffer for 30 seconds.
 */
using Aufgaben.Base;
using Aufgaben.Classes;
using Aufgaben.Model;
using Aufgaben.View;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Threading;

namespace Aufgaben.ViewModel
{
    public class TaskListViewModel : ViewModelBase
    {
        /// <summary>
        /// True only while SetDoneWithFollowUps completes a task, so the Status branch of
        /// OnTaskItemPropertyChanged does not activate a follow-up chain that is about to be
        /// deleted.
        /// </summary>
        private bool _skipFollowUpActivation;
        /// <summary>
        /// Holds the successors of the selected task in chain order, without the selected task
        /// itself. RebuildFollowUpChain refills it whenever the selection or any FollowUpTaskId
        /// changes.
        /// </summary>
        public ObservableCollection<FollowUpChainItemViewModel> SelectedFollowUpChain { get; } = [];
        /// <summary>
        /// Tags the parser finds in the text being typed for a new task; UpdateNewTaskPreview
        /// refills it on every title change.
        /// </summary>
        public ObservableCollection<string> NewTaskPreviewTags { get; } = [];
        /// <summary>
        /// Display pairs for the sort picker; the chosen value goes through SelectedSortOrder into
        /// Settings.
        /// </summary>
        public IReadOnlyList<SortOrderOption> SortOrderOptions { get; } =
        [
            new(TaskSortOrder.DueDateThenPriority, "Fälligkeit, dann Priorität"),
            new(TaskSortOrder.PriorityThenDueDate, "Priorität, dann Fälligkeit"),
            new(TaskSortOrder.TitleAlphabetically, "Titel (A–Z)"),
            new(TaskSortOrder.CreatedDateNewest, "Erstellt (neueste zuerst)"),
        ];
        /// <summary>
        /// Display pairs for the grouping picker; the chosen value goes through SelectedGrouping
        /// into Settings.
        /// </summary>
        public IReadOnlyList<GroupingOption> GroupingOptions { get; } =
        [
            new(TaskGrouping.DueDate, "Nach Fälligkeit"),
            new(TaskGrouping.Priority, "Nach Priorität"),
            new(TaskGrouping.Status, "Nach Status"),
            new(TaskGrouping.Tags, "Nach Tags"),
            new(TaskGrouping.None, "Keine Gruppierung"),
        ];
        /// <summary>
        /// None of the wiring done by the other constructor runs here: there are no repositories,
        /// settings, commands, timers or view.
        /// </summary>
        public TaskListViewModel()
        {
        }

        /// <summary>
        /// The order of the steps below matters: tasks are loaded before the view is created over
        /// them, and LoadSettings runs after the view exists so it can install the full filter.
        /// </summary>
        public TaskListViewModel(
            ITaskRepository repo,
            ISettingsRepository settingsRepository,
            Settings settings,
            ITaskTemplateRepository? templateRepository = null)
        {
            _repo = repo;
            _settingsRepository = settingsRepository;
            _templateRepository = templateRepository;
            Settings = settings;
            _tagColorService = new TagColorService(settings);
            // The static TagColorService.Current points at this instance's service, so each
            // constructed view model replaces the one before it there.
            TagColorService.Current = _tagColorService;

            // Debounced save: the last task that changed is written; an edit to a second task
            // within 500 ms writes the pending first one at once.
            _saveDebounceTimer.Tick += (_, _) =>
            {
                // The timer stops itself, so each burst of edits ends in a single write 500 ms
                // after the last change.
                _saveDebounceTimer.Stop();
                if (_pendingSaveItem != null)
                {
                    _repo.Update(_pendingSaveItem);
                }
            };

            // The derived flags depend on how many tasks are selected, so every selection change
            // re-notifies them.
            SelectedItems.CollectionChanged += (s, e) =>
            {
                OnPropertyChanged(nameof(AufgabenDetailsVisibility));
                OnPropertyChanged(nameof(HasMultipleSelected));
                OnPropertyChanged(nameof(HasAnySelectedTask));
                OnPropertyChanged(nameof(SelectedTasksTags));
                OnPropertyChanged(nameof(HasSelectedTasksTags));
            };
            // Adding or removing tasks can change the set of known tags.
            Tasks.CollectionChanged += (_, _) =>
            {
                NotifyAllTagsChanged();
            };

            ReloadTasks();
            ReloadTemplates();
            InitializeCommands();
            // Lists every AufgabenStatus value in declaration order for the status picker.
            StatusOptions = [.. Enum.GetValues(typeof(AufgabenStatus)).Cast<AufgabenStatus>()];

            TasksView = CollectionViewSource.GetDefaultView(Tasks);
            // This first filter only hides finished and pending follow-up tasks; LoadSettings
            // below replaces it with the full predicate.
            TasksView.Filter = o => ((TaskItem)o).IsOpen && !((TaskItem)o).IsPendingFollowUp;
            ApplyGroupingAndSorting();
            // With live grouping a task whose grouped property changes moves to its new group
            // without a full Refresh, as long as the view supports live shaping.
            if (TasksView is ICollectionViewLiveShaping liveShapingView)
            {
                liveShapingView.IsLiveGrouping = true;
            }
            ((INotifyCollectionChanged)TasksView).CollectionChanged += TaskCollectionChanged;

            LoadSettings();

            // Run once so the bound flags and the follow-up chain start from a consistent empty
            // state; _lastSelectedTaskItem is still null here, so the value stays null.
            SelectedTaskItem = null;

            // Once a minute the date is compared with the last one seen. Only when it has rolled
            // over is the view refreshed, so date-based filters and grouping such as Today,
            // Overdue and ThisWeek move tasks on their own after midnight.
            _refreshViewTimer.Interval = TimeSpan.FromMinutes(1);
            lastCheckedDate = DateTime.Today;
            _refreshViewTimer.Tick += (s, e) => {
                if(lastCheckedDate.Date != DateTime.Today)
                    TasksView?.Refresh();
                lastCheckedDate = DateTime.Today;
            };
            _refreshViewTimer.Start();

            // Fires 30 seconds after the latest delete and discards the undo buffer.
            _undoClearTimer.Tick += (_, _) => ClearUndoBuffer();
        }

        /// <summary>
        /// Raised after most task property changes and after any change to the view's contents, so
        /// the view can recompute column widths.
        /// </summary>
        public event EventHandler? UpdateAutoWidthsColumns;

        /// <summary>
        /// Creates a task from the typed text, using the natural language parser for due date,
        /// reminder, recurrence and tags, and falls back to the manually picked due date.
        /// </summary>
        private void AddTask()
        {
            if (string.IsNullOrWhiteSpace(NewTaskTitle)) return;

            NaturalLanguageParserResult parsed;
            try
            {
                parsed = NaturalLanguageParser.Parse(NewTaskTitle);
            }
            catch
            {
                // If the parser throws, the raw text becomes the title and nothing else is derived
                // from it.
                parsed = new NaturalLanguageParserResult { Title = NewTaskTitle };
            }

            // The cleaned title is used only when a date or time was parsed. If the whole text was
            // a date phrase and the cleaned title is blank, the typed text is used instead.
            var titleToUse = parsed.HasParsedDateOrTime ? parsed.Title : NewTaskTitle;
            if (string.IsNullOrWhiteSpace(titleToUse))
            {
                titleToUse = NewTaskTitle;
            }

            var newTask = TasksFactory.CreateTaskItem(titleToUse);

            // Use parsed due date, or fall back to the manually picked one
            newTask.DueDate = parsed.DueDate ?? NewTaskDueDate;

            // Use parsed reminder time if available, otherwise apply the default reminder time for the due date
            if (parsed.ReminderDateTime.HasValue)
            {
                newTask.ReminderDate = parsed.ReminderDateTime;
            }
            else
            {
                // Does nothing unless the task has a due date and the default-reminder setting is
                // on.
                SetDefaultReminderTime(newTask);
            }

            if (parsed.Recurrence is not null)
            {
                newTask.RecurrencePattern = parsed.Recurrence;
            }

            foreach (var tag in parsed.Tags)
            {
                newTask.AddTag(tag);
            }

            // The current setting is copied onto the task, so changing the setting later does not
            // affect tasks that already exist.
            newTask.DeleteTaskOnFinish = Settings.DeleteTasksOnFinish;
            // The task is stored before it enters the collection. The view's Add event can select
            // it there, and the assignment below selects it even when the filter hides it.
            _repo.Add(newTask);
            Tasks.Add(newTask);
            // The handler is attached only after all initial assignments, so they do not trigger
            // further saves.
            newTask.PropertyChanged += OnTaskItemPropertyChanged;
            SelectedTaskItem = newTask;
            // Clearing the title also clears the preview through the NewTaskTitle setter.
            NewTaskTitle = string.Empty;
            NewTaskDueDate = null;
        }

        /// <summary>
        /// Installs a predicate that reads the current filter properties each time it is evaluated.
        /// Later filter changes therefore only need Refresh, and assigning Filter refreshes the
        /// view itself.
        /// </summary>
        private void AktualisiereTasksViewFilter()
        {
            TasksView.Filter = o =>
            {
                var task = (TaskItem)o;
                // Checks run cheapest first: pending follow-ups, then finished tasks, the quick
                // filter, an exact case-insensitive tag match, and finally the search text as a
                // substring of title, notes or any tag.
                if (task.IsPendingFollowUp) return false; // Folgeaufgaben immer ausgeblendet
                if (!Settings.ShowFinishedTasks && !task.IsOpen) return false;
                if (!MatchesQuickFilter(task)) return false;
                if (!string.IsNullOrEmpty(SelectedTagFilter) && !task.TagsStorage.Contains(SelectedTagFilter, StringComparer.OrdinalIgnoreCase))
                    return false;
                if (string.IsNullOrWhiteSpace(SearchText)) return true;
                return (task.Title ?? string.Empty).Contains(SearchText, StringComparison.OrdinalIgnoreCase)
                    || (task.Notes ?? string.Empty).Contains(SearchText, StringComparison.OrdinalIgnoreCase)
                    || task.TagsStorage.Any(t => t.Contains(SearchText, StringComparison.OrdinalIgnoreCase));
            };
        }

        /// <summary>
        /// Today and ThisWeek are upper bounds only, so overdue tasks also pass them. A task due
        /// last week passes ThisWeek because its date is before DateHelper.EndOfWeek of today.
        /// </summary>
        private bool MatchesQuickFilter(TaskItem taskItem)
        {
            return SelectedQuickFilter switch
            {
                QuickFilter.Today => taskItem.DueDate.HasValue && taskItem.DueDate.Value.Date <= DateTime.Today,
                QuickFilter.Overdue => taskItem.IsOverdue,
                QuickFilter.ThisWeek => taskItem.DueDate.HasValue && taskItem.DueDate.Value.Date <= DateHelper.EndOfWeek(DateTime.Today),
                QuickFilter.NoDueDate => !taskItem.DueDate.HasValue,
                _ => true
            };
        }

        /// <summary>
        /// Creates the next instance of a recurring task and turns recurrence off on the original,
        /// so completing the original again does not create another one. Throws when the task has
        /// no due date.
        /// </summary>
        private TaskItem CreateNextTaskRecurrence(TaskItem taskItem)
        {
            var nextOccurrence = taskItem?.DueDate is null ? throw new InvalidOperationException("'DueDate' darf nicht null sein: Erstellen der neuen Wiederholungs-Instanz") : taskItem.RecurrencePattern.GetNextOccurrence(taskItem.DueDate.Value);
            var nextTask = taskItem.Clone();
            nextTask.ReminderShown = false;
            nextTask.MovedReminder = null;
            nextTask.DueDate = nextOccurrence;
            if (taskItem.DueDate.HasValue && taskItem.ReminderDate.HasValue)
            {
                // Keeps the reminder's distance from the due date. A reminder six hours before the
                // old due date becomes one six hours before the next.
                var offset = taskItem.ReminderDate.Value - taskItem.DueDate.Value;
                nextTask.ReminderDate = nextTask.DueDate.Value.Add(offset);
            }
            if (nextTask.HasSteps)
            {
                nextTask.ResetSteps();
            }
            if (taskItem.FollowUpTaskId.HasValue)
            {
                var originalFollowUp = Tasks.FirstOrDefault(t => t.TaskId == taskItem.FollowUpTaskId);
                if (originalFollowUp != null)
                {
                    // The copy gets its own pending copy of the follow-up chain, so it does not
                    // share follow-ups with the original.
                    var clonedInactiveChain = CloneFollowUpChain(originalFollowUp);
                    nextTask.FollowUpTaskId = clonedInactiveChain.TaskId;
                }
            }
            // All fields are set before the handler is attached, so these assignments cause no
            // extra writes; the explicit Add and Update persist them.
            _repo.Add(nextTask);
            Tasks.Add(nextTask);
            _repo.Update(nextTask);
            nextTask.PropertyChanged += OnTaskItemPropertyChanged;
            // The original is written explicitly after its pattern type is set to None.
            taskItem.RecurrencePattern.Type = RecurrenceType.None;
            _repo.Update(taskItem);
            return nextTask;
        }

        /// <summary>
        /// Replaces or extends the task list with generated tasks according to the dialog options;
        /// a null result means the dialog was cancelled.
        /// </summary>
        private void CreateTestTasks()
        {
            var options = DialogService.ShowTestTaskOptionsDialog();
            if (options == null) return;

            SelectedTaskItem = null;

            if (options.DeleteExisting)
            {
                // Handlers are detached before the list is cleared so the removed objects no
                // longer reach OnTaskItemPropertyChanged.
                foreach (var task in Tasks)
                {
                    task.PropertyChanged -= OnTaskItemPropertyChanged;
                }
                _repo.DeleteAll();
                Tasks.Clear();
            }

            var generated = TestTaskGenerator.Generate(options);
            // Generated tasks are stored in one batch, then each is subscribed and added to the
            // collection.
            _repo.AddRange(generated);
            foreach (var task in generated)
            {
                task.PropertyChanged += OnTaskItemPropertyChanged;
                Tasks.Add(task);
            }
        }

        // ── Mehrfachauswahl ──────────────────────────────────────────────────
        private void DeleteSelectedTasks()
        {
            // The snapshot matters because deleting tasks changes SelectedItems while the loop
            // runs.
            var selectedTasks = SelectedItems.OfType<TaskItem>().ToList();
            var message = $"Wollen Sie {(selectedTasks.Count > 1 ? "alle gewählten Aufgaben" : "die gewählte Aufgabe")} wirklich löschen?";
            if (DialogService.ShowConfirmationDialog(message,$"{(selectedTasks.Count > 1 ? "Aufgaben" : "Aufgabe")} löschen"))
            {
                // Only the most recent delete can be undone, because the buffer is emptied first.
                // For a selected A with chain A→B→C the buffer ends as C, B, A, so UndoDelete
                // re-adds the chain deepest first and then selects A.
                _deletedTasksBuffer.Clear();
                foreach (var taskItem in selectedTasks)
                {
                    // A selected follow-up may already be buffered with its parent's chain.
                    if (_deletedTasksBuffer.Contains(taskItem)) continue;
                    CollectAndDeleteFollowUpChainForUndo(taskItem);
                    _deletedTasksBuffer.Add(taskItem);
                    DeleteTask(taskItem);
                }
                SelectedTaskItem = null;
                OnPropertyChanged(nameof(CanUndoDelete));
                // Restarting the timer gives each delete its own full 30 seconds for undo.
                _undoClearTimer.Stop();
                _undoClearTimer.Start();
            }
        }

        /// <summary>
        /// Walks to the end of the chain before adding anything, so tasks reach the buffer and are
        /// deleted deepest first. A missing successor id ends the walk.
        /// </summary>
        private void CollectAndDeleteFollowUpChainForUndo(TaskItem taskItem)
        {
            if (!taskItem.FollowUpTaskId.HasValue) return;

            var followUpTask = Tasks.FirstOrDefault(t => t.TaskId == taskItem.FollowUpTaskId);
            if (followUpTask is null) return;

            CollectAndDeleteFollowUpChainForUndo(followUpTask);
            _deletedTasksBuffer.Add(followUpTask);
            DeleteTask(followUpTask);
        }

        private void DeleteTask(TaskItem taskItem)
        {
            // The task is unsubscribed and removed from the list only when the repository reports
            // the delete; otherwise it stays in the list and subscribed.
            if (_repo.Delete(taskItem))
            {
                taskItem.PropertyChanged -= OnTaskItemPropertyChanged;
                Tasks.Remove(taskItem);
            }
        }

        /// <summary>
        /// Re-adds every buffered task, in buffer order, to both the repository and the list. The
        /// view's Add events select each in turn, and the final assignment selects the last
        /// buffered task.
        /// </summary>
        private void UndoDelete()
        {
            foreach (var task in _deletedTasksBuffer.ToList())
            {
                _repo.Add(task);
                Tasks.Add(task);
                task.PropertyChanged += OnTaskItemPropertyChanged;
            }
            SelectedTaskItem = _deletedTasksBuffer.LastOrDefault();
            ClearUndoBuffer();
        }

        /// <summary>
        /// Stops the timer and empties the buffer, and re-notifies CanUndoDelete so the undo
        /// command updates.
        /// </summary>
        private void ClearUndoBuffer()
        {
            _undoClearTimer.Stop();
            _deletedTasksBuffer.Clear();
            OnPropertyChanged(nameof(CanUndoDelete));
        }

        /// <summary>
        /// Copies the tasks the view currently shows, in view order, to the clipboard with a
        /// separator line between entries and none after the last.
        /// </summary>
        private void ExportToPlainText()
        {
            const string separatorLine = "------------------------------------------------------------------------";
            var newLine = Environment.NewLine;

            var taskTexts = TasksView?.Cast<TaskItem>().Select(t => t.ExportToText()) ?? [];
            Clipboard.SetText(string.Join($"{newLine}{separatorLine}{newLine}", taskTexts));
            MessageBox.Show("Aufgaben wurden in die Zwischenablage kopiert.", "Export erfolgreich", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        /// <summary>
        /// Rebuilds grouping and sorting from Settings. DeferRefresh batches the clears and adds
        /// into a single refresh when the using block ends.
        /// </summary>
        private void ApplyGroupingAndSorting()
        {
            // SelectedSortOrder and SelectedGrouping call this, and it returns early when no view
            // exists yet.
            if (TasksView is null) return;

            using (TasksView.DeferRefresh())
            {
                TasksView.GroupDescriptions.Clear();
                TasksView.SortDescriptions.Clear();

                var groupDescription = TaskViewOrdering.BuildGroupDescription(SelectedGrouping);
                if (groupDescription is not null)
                {
                    TasksView.GroupDescriptions.Add(groupDescription);
                }

                // The sort list depends on the grouping as well, so both are rebuilt together.
                foreach (var sortDescription in TaskViewOrdering.BuildSortDescriptions(SelectedGrouping, SelectedSortOrder))
                {
                    TasksView.SortDescriptions.Add(sortDescription);
                }
            }
        }

        /// <summary>
        /// Each CanExecute predicate mirrors the guard of its action. WPF re-queries them, and
        /// OnTaskItemPropertyChanged forces a re-query when follow-up links change.
        /// </summary>
        private void InitializeCommands()
        {
            DeleteTaskCommand = new RelayCommand(DeleteSelectedTasks);
            SetDoneCommand = new RelayCommand<TaskItem>(task => SetDone(task), task => CanExecuteSetDone(task));
            SetSelectedTasksDoneCommand = new RelayCommand(
                SetSelectedTasksDone,
                () => SelectedItems.OfType<TaskItem>().Any(CanExecuteSetDone));
            AddTaskCommand = new RelayCommand(AddTask, () => !string.IsNullOrWhiteSpace(NewTaskTitle));
            CreateTestTasksCommand = new RelayCommand(CreateTestTasks);
            ExportToPlainTextCommand = new RelayCommand(ExportToPlainText);
            ShowSettingsCommand = new RelayCommand(ShowSettings);
            ShowUpdateDialogCommand = new RelayCommand(ShowUpdateDialog, () => HasUpdateAvailable);
            ShowAboutCommand = new RelayCommand(ShowAbout);
            // Duplicating and saving as a template need exactly one selected task.
            DuplicateTaskCommand = new RelayCommand(DuplicateSelectedTask, () => SelectedTaskItem != null && SelectedItems.Count == 1);
            PostponeDueDateCommand = new RelayCommand<string>(
                PostponeSelectedTasksDueDate,
                _ => SelectedItems.OfType<TaskItem>().Any(t => t.DueDate.HasValue));
            SetTagFilterCommand = new RelayCommand<string>(tag => SelectedTagFilter = tag);
            ShowTagManagerCommand = new RelayCommand(ManageTags, () => AllTags.Any());
            SaveAsTemplateCommand = new RelayCommand(SaveSelectedTaskAsTemplate, () => _templateRepository != null && SelectedTaskItem != null && SelectedItems.Count == 1);
            CreateTaskFromTemplateCommand = new RelayCommand<TaskTemplate?>(CreateTaskFromTemplate, template => template != null);
            ShowTemplateManagerCommand = new RelayCommand(ManageTemplates, () => _templateRepository != null);
            ResetFiltersCommand = new RelayCommand(
                () =>
                {
                    SearchText = string.Empty;
                    SelectedTagFilter = null;
                    SelectedQuickFilter = QuickFilter.All;
                    // Setting ShowFinishedTasks raises a Settings change, which saves Settings and
                    // reinstalls the filter in SettingsPropertyChanged.
                    Settings.ShowFinishedTasks = false;
                });
            UndoDeleteCommand = new RelayCommand(UndoDelete, () => CanUndoDelete);
            // A task can have only one direct follow-up, so the command is disabled once one is
            // linked.
            AddFollowUpForTaskCommand = new RelayCommand<TaskItem?>(AddFollowUpForTask, parent => parent is null || !parent.FollowUpTaskId.HasValue);
            RemoveFollowUpForTaskCommand = new RelayCommand<TaskItem?>(RemoveFollowUpForTask);
            // Needs exactly one selected task that has a follow-up and can still be completed.
            SetDoneWithFollowUpsCommand = new RelayCommand<TaskItem?>(SetDoneWithFollowUps, t => t?.FollowUpTaskId is not null && SelectedItems.Count == 1 && CanExecuteSetDone(t));
            BulkSetStatusCommand = new RelayCommand<string>(BulkSetStatus, _ => HasAnySelectedTask);
            BulkAdjustPriorityCommand = new RelayCommand<string>(BulkAdjustPriority, _ => HasAnySelectedTask);
            BulkAddTagCommand = new RelayCommand<string>(BulkAddTag, _ => HasAnySelectedTask);
            BulkRemoveTagCommand = new RelayCommand<string>(BulkRemoveTag, _ => HasAnySelectedTask);
            HideDetailsPanelCommand = new RelayCommand(() => IsDetailsPanelEnabled = false);
        }

        private void DuplicateSelectedTask()
        {
            // Tasks.Add selects the duplicate, so the original is kept in a local.
            var original = SelectedTaskItem;
            if (original == null) return;

            var duplicate = original.Clone();
            // The copy never recurs, and its title gets the " (Kopie)" suffix.
            duplicate.RecurrencePattern.Type = RecurrenceType.None;
            duplicate.Title = original.Title + " (Kopie)";

            _repo.Add(duplicate);
            Tasks.Add(duplicate);
            duplicate.PropertyChanged += OnTaskItemPropertyChanged;

            if (original.FollowUpTaskId.HasValue)
            {
                var originalFollowUp = Tasks.FirstOrDefault(t => t.TaskId == original.FollowUpTaskId);
                if (originalFollowUp != null)
                {
                    // Like a new recurrence, the duplicate gets its own pending copy of the
                    // follow-up chain.
                    var clonedChain = CloneFollowUpChain(originalFollowUp);
                    duplicate.FollowUpTaskId = clonedChain.TaskId;
                }
            }

            SelectedTaskItem = duplicate;
        }

        // ── Mehrfachauswahl ──────────────────────────────────────────────────
        private void BulkSetStatus(string? statusStr)
        {
            // The status is parsed by enum name. Each assignment runs the Status branch of
            // OnTaskItemPropertyChanged, so follow-up activation, recurrence and delete-on-finish
            // apply to every selected task.
            if (statusStr is null || !Enum.TryParse<AufgabenStatus>(statusStr, out var status)) return;
            foreach (var task in SelectedItems.OfType<TaskItem>().ToList())
                task.Status = status;
        }

        private void BulkAdjustPriority(string? deltaStr)
        {
            // int.TryParse accepts a sign, so "+1" and "-1" both work. The result is clamped to
            // -5..5; a priority of 4 with "+2" becomes 5.
            if (deltaStr is null || !int.TryParse(deltaStr, out var delta)) return;
            foreach (var task in SelectedItems.OfType<TaskItem>().ToList())
                task.Priority = Math.Clamp(task.Priority + delta, -5, 5);
        }

        /// <summary>
        /// A blank tag opens a dialog for the name, told how many tasks are selected. The tag is
        /// added only to tasks that lack it under a case-insensitive comparison, so differently
        /// cased duplicates are not added.
        /// </summary>
        private void BulkAddTag(string? tag)
        {
            var tasks = SelectedItems.OfType<TaskItem>().ToList();
            if (tasks.Count == 0) return;
            if (string.IsNullOrWhiteSpace(tag))
            {
                tag = DialogService.ShowTagNameDialog(tasks.Count);
                if (string.IsNullOrWhiteSpace(tag)) return;
            }
            foreach (var task in tasks)
            {
                if (!task.TagsStorage.Contains(tag, StringComparer.OrdinalIgnoreCase))
                {
                    task.AddTag(tag);
                    // Each changed task is written explicitly.
                    _repo.Update(task);
                }
            }
            NotifyAllTagsChanged();
            OnPropertyChanged(nameof(SelectedTasksTags));
            OnPropertyChanged(nameof(HasSelectedTasksTags));
        }

        private void BulkRemoveTag(string? tag)
        {
            if (string.IsNullOrWhiteSpace(tag)) return;
            foreach (var task in SelectedItems.OfType<TaskItem>().ToList())
            {
                // The tag is matched case-insensitively, but removal uses the spelling stored on
                // the task.
                var existing = task.TagsStorage.FirstOrDefault(t => t.Equals(tag, StringComparison.OrdinalIgnoreCase));
                if (existing != null)
                {
                    task.RemoveTag(existing);
                    _repo.Update(task);
                }
            }
            // The tag filter is cleared only when no non-pending task still carries the removed
            // tag, because AllTags skips pending follow-ups.
            if (!string.IsNullOrEmpty(SelectedTagFilter)
                && SelectedTagFilter.Equals(tag, StringComparison.OrdinalIgnoreCase)
                && !AllTags.Contains(SelectedTagFilter, StringComparer.OrdinalIgnoreCase))
            {
                SelectedTagFilter = null;
            }
            NotifyAllTagsChanged();
            OnPropertyChanged(nameof(SelectedTasksTags));
            OnPropertyChanged(nameof(HasSelectedTasksTags));
        }

        /// <summary>
        /// Accepts "custom" for a dialog, "1w" for one week, or a number followed by one unit
        /// character counted as days: "3d" strips the last character and gives three days.
        /// </summary>
        private void PostponeSelectedTasksDueDate(string? parameter)
        {
            int value;
            PostponeUnit unit;

            if (parameter == "custom")
            {
                // The dialog is owned by the active window, or by the main window when none is
                // active.
                var owner = Application.Current.Windows.OfType<Window>().FirstOrDefault(w => w.IsActive) ?? Application.Current.MainWindow;
                var postponeView = new PostponeDueDateView { Owner = owner };
                if (!postponeView.ShowDialog().GetValueOrDefault())
                    return;
                value = postponeView.PostponeValue;
                unit = postponeView.PostponeUnit;
            }
            else if (parameter == "1w")
            {
                value = 1;
                unit = PostponeUnit.Wochen;
            }
            else
            {
                value = int.Parse(parameter![..^1]);
                unit = PostponeUnit.Tage;
            }

            foreach (var task in SelectedItems.OfType<TaskItem>().Where(t => t.DueDate.HasValue).ToList())
            {
                // Overdue tasks are moved from yesterday at midnight, so "1d" on a task due nine
                // days ago makes it due today. Tasks not yet overdue keep their date and time.
                var baseDate = task.DueDate!.Value < DateTime.Today ? DateTime.Today.AddDays(-1) : task.DueDate.Value;
                // Each assignment goes through OnTaskItemPropertyChanged: an immediate write, a
                // view refresh and a new default reminder.
                task.DueDate = unit switch
                {
                    PostponeUnit.Arbeitstage => DateHelper.AddWorkingDays(baseDate, value),
                    PostponeUnit.Wochen => baseDate.AddDays(value * 7),
                    _ => baseDate.AddDays(value)
                };
            }
        }
        // ────────────────────────────────────────────────────────────────────

        public ICommand AddTaskCommand { get; set; }
        public ICommand AddFollowUpForTaskCommand { get; set; }
        public ICommand RemoveFollowUpForTaskCommand { get; set; }
        /// <summary>
        /// Details are shown only when the panel is enabled and exactly one task is selected.
        /// </summary>
        public Visibility AufgabenDetailsVisibility => IsDetailsPanelEnabled && SelectedTaskItem != null && SelectedItems.Count == 1
            ? Visibility.Visible
            : Visibility.Collapsed;

        private bool _isDetailsPanelEnabled = true;
        public bool IsDetailsPanelEnabled
        {
            get => _isDetailsPanelEnabled;
            // Notifies the visibility only when the value actually changed.
            set { if (SetProperty(ref _isDetailsPanelEnabled, value)) OnPropertyChanged(nameof(AufgabenDetailsVisibility)); }
        }
        public ICommand HideDetailsPanelCommand { get; set; }
        /// <summary>
        /// True from a delete until the undo or the 30 second timer empties the buffer.
        /// </summary>
        public bool CanUndoDelete => _deletedTasksBuffer.Count > 0;
        public bool HasMultipleSelected => SelectedItems.Count > 1;
        public bool HasAnySelectedTask => SelectedItems.OfType<TaskItem>().Any();
        public ICommand CreateTestTasksCommand { get; set; }
        public ICommand DeleteTaskCommand { get; set; }
        public ICommand DuplicateTaskCommand { get; set; }
        public ICommand PostponeDueDateCommand { get; set; }
        public ICommand SetTagFilterCommand { get; set; }
        public ICommand ShowTagManagerCommand { get; set; }
        public ICommand SaveAsTemplateCommand { get; set; }
        public ICommand CreateTaskFromTemplateCommand { get; set; }
        public ICommand ShowTemplateManagerCommand { get; set; }
        public ICommand ResetFiltersCommand { get; set; }
        public ICommand UndoDeleteCommand { get; set; }
        public ICommand BulkSetStatusCommand { get; set; }
        public ICommand BulkAdjustPriorityCommand { get; set; }
        public ICommand BulkAddTagCommand { get; set; }
        public ICommand BulkRemoveTagCommand { get; set; }
        /// <summary>
        /// Assigned from outside after construction; every dialog command and RemoveFollowUpForTask
        /// use it.
        /// </summary>
        public IDialogService DialogService { get; set; }
        public ICommand ExportToPlainTextCommand { get; set; }
        public DateTime? NewTaskDueDate
        {
            get { return _newTaskDueDate; }
            set { SetProperty(ref _newTaskDueDate, value); }
        }
        public string NewTaskTitle
        {
            get { return _newTaskTitle; }
            // Every change re-parses the text so the preview chips follow the typing.
            set
            {
                SetProperty(ref _newTaskTitle, value);
                UpdateNewTaskPreview();
            }
        }
        public string? NewTaskPreviewDueDate
        {
            get => _newTaskPreviewDueDate;
            // The private setters also notify the matching Has flag, because those flags read the
            // backing fields.
            private set
            {
                SetProperty(ref _newTaskPreviewDueDate, value);
                OnPropertyChanged(nameof(HasNewTaskPreviewDueDate));
            }
        }
        public bool HasNewTaskPreviewDueDate => !string.IsNullOrEmpty(_newTaskPreviewDueDate);
        public string? NewTaskPreviewReminder
        {
            get => _newTaskPreviewReminder;
            private set
            {
                SetProperty(ref _newTaskPreviewReminder, value);
                OnPropertyChanged(nameof(HasNewTaskPreviewReminder));
            }
        }
        public bool HasNewTaskPreviewReminder => !string.IsNullOrEmpty(_newTaskPreviewReminder);
        public string? NewTaskPreviewRecurrence
        {
            get => _newTaskPreviewRecurrence;
            private set
            {
                SetProperty(ref _newTaskPreviewRecurrence, value);
                OnPropertyChanged(nameof(HasNewTaskPreviewRecurrence));
            }
        }
        public bool HasNewTaskPreviewRecurrence => !string.IsNullOrEmpty(_newTaskPreviewRecurrence);
        public bool HasNewTaskPreviewTags => NewTaskPreviewTags.Count > 0;
        /// <summary>
        /// True when any preview part exists; UpdateNewTaskPreview notifies it after setting all
        /// the parts.
        /// </summary>
        public bool HasNewTaskPreview => HasNewTaskPreviewDueDate || HasNewTaskPreviewReminder || HasNewTaskPreviewRecurrence || HasNewTaskPreviewTags;

        /// <summary>
        /// Fills the preview from a parse of the current title. Blank text or a parser exception
        /// clears every part.
        /// </summary>
        private void UpdateNewTaskPreview()
        {
            NaturalLanguageParserResult? parsed = null;
            if (!string.IsNullOrWhiteSpace(_newTaskTitle))
            {
                try
                {
                    parsed = NaturalLanguageParser.Parse(_newTaskTitle);
                }
                catch
                {
                    parsed = null;
                }
            }

            // The day-name format follows the current culture. The reminder preview shows only the
            // time of day.
            NewTaskPreviewDueDate = parsed?.DueDate?.ToString("ddd., dd.MM.yyyy");
            NewTaskPreviewReminder = parsed?.ReminderDateTime.HasValue == true
                ? parsed.ReminderDateTime.Value.ToString("HH:mm 'Uhr'")
                : null;
            NewTaskPreviewRecurrence = parsed?.Recurrence?.ToString();

            NewTaskPreviewTags.Clear();
            if (parsed?.Tags is not null)
            {
                foreach (var tag in parsed.Tags)
                {
                    NewTaskPreviewTags.Add(tag);
                }
            }
            OnPropertyChanged(nameof(HasNewTaskPreviewTags));
            OnPropertyChanged(nameof(HasNewTaskPreview));
        }

        /// <summary>
        /// Recomputed on every read. Pending follow-ups are left out, and among case variants the
        /// spelling met first is kept before sorting.
        /// </summary>
        public IEnumerable<string> AllTags => Tasks.Where(t => !t.IsPendingFollowUp).SelectMany(t => t.TagsStorage).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(t => t);
        public bool HasAnyTags => AllTags.Any();
        private void NotifyAllTagsChanged()
        {
            OnPropertyChanged(nameof(AllTags));
            OnPropertyChanged(nameof(HasAnyTags));
        }
        /// <summary>
        /// Tags of the selected tasks with the same case-insensitive de-duplication; the bulk tag
        /// commands re-notify it.
        /// </summary>
        public IEnumerable<string> SelectedTasksTags
            => SelectedItems.OfType<TaskItem>().SelectMany(t => t.TagsStorage)
                            .Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(t => t);
        public bool HasSelectedTasksTags => SelectedTasksTags.Any();
        /// <summary>
        /// Enumerates the view, so it reflects the current filter.
        /// </summary>
        public bool HasVisibleTasks => TasksView?.Cast<object>().Any() == true;
        /// <summary>
        /// Pending follow-ups do not count as tasks here.
        /// </summary>
        public bool NoTasksExist => TotalTaskCount == 0;
        /// <summary>
        /// Hiding finished tasks counts as an active filter, so this stays true after
        /// ResetFiltersCommand.
        /// </summary>
        public bool IsAnyFilterActive =>
            !string.IsNullOrEmpty(SearchText) ||
            !string.IsNullOrEmpty(SelectedTagFilter) ||
            IsQuickFilterActive ||
            !Settings.ShowFinishedTasks;
        public string SearchText
        {
            get { return _searchText; }
            // The filter predicate reads SearchText directly, so a Refresh is enough to apply it.
            set
            {
                SetProperty(ref _searchText, value);
                TasksView?.Refresh();
                OnPropertyChanged(nameof(HasVisibleTasks));
                OnPropertyChanged(nameof(IsAnyFilterActive));
            }
        }
        public string? SelectedTagFilter
        {
            get { return _selectedTagFilter; }
            // Same pattern as SearchText: store, refresh, then re-notify the dependent flags.
            set
            {
                SetProperty(ref _selectedTagFilter, value);
                TasksView?.Refresh();
                OnPropertyChanged(nameof(HasVisibleTasks));
                OnPropertyChanged(nameof(IsTagFilterActive));
                OnPropertyChanged(nameof(IsAnyFilterActive));
            }
        }
        public bool IsTagFilterActive => !string.IsNullOrEmpty(_selectedTagFilter);
        public QuickFilter SelectedQuickFilter
        {
            // Stored in Settings, so the choice persists with the other settings. With no Settings
            // it reads as All.
            get => Settings?.QuickFilter ?? QuickFilter.All;
            set
            {
                // An unchanged value returns early and avoids a needless refresh.
                if (Settings is null || Settings.QuickFilter == value)
                {
                    return;
                }
                Settings.QuickFilter = value;
                OnPropertyChanged();
                TasksView?.Refresh();
                OnPropertyChanged(nameof(HasVisibleTasks));
                OnPropertyChanged(nameof(IsQuickFilterActive));
                OnPropertyChanged(nameof(QuickFilterDisplay));
                OnPropertyChanged(nameof(IsAnyFilterActive));
            }
        }
        public bool IsQuickFilterActive => SelectedQuickFilter != QuickFilter.All;
        /// <summary>
        /// German display text for the active quick filter; any other value shows "Alle".
        /// </summary>
        public string QuickFilterDisplay => SelectedQuickFilter switch
        {
            QuickFilter.Today => "Heute",
            QuickFilter.Overdue => "Überfällig",
            QuickFilter.ThisWeek => "Diese Woche",
            QuickFilter.NoDueDate => "Ohne Termin",
            _ => "Alle"
        };
        public TaskSortOrder SelectedSortOrder
        {
            // Stored in Settings; a change rebuilds the sort descriptions.
            get => Settings?.SortOrder ?? TaskSortOrder.DueDateThenPriority;
            set
            {
                if (Settings is null || Settings.SortOrder == value)
                {
                    return;
                }

                Settings.SortOrder = value;
                OnPropertyChanged();
                ApplyGroupingAndSorting();
            }
        }
        public TaskGrouping SelectedGrouping
        {
            // Stored in Settings; a change rebuilds both group and sort descriptions.
            get => Settings?.Grouping ?? TaskGrouping.DueDate;
            set
            {
                if (Settings is null || Settings.Grouping == value)
                {
                    return;
                }

                Settings.Grouping = value;
                OnPropertyChanged();
                ApplyGroupingAndSorting();
            }
        }
        /// <summary>
        /// Collapsed state is keyed by the current grouping and the exact, case-sensitive group
        /// name, so the same name under another grouping is tracked separately.
        /// </summary>
        public bool IsGroupCollapsed(string groupName)
        {
            if (Settings is null || string.IsNullOrEmpty(groupName)) return false;
            return Settings.CollapsedGroups.Any(g =>
                g.Grouping == SelectedGrouping &&
                string.Equals(g.GroupName, groupName, StringComparison.Ordinal));
        }
        public void SetGroupCollapsed(string groupName, bool collapsed)
        {
            if (Settings is null || string.IsNullOrEmpty(groupName)) return;
            // Does nothing when the state already matches, which keeps Settings from being
            // reassigned without a change.
            if (IsGroupCollapsed(groupName) == collapsed) return;

            // Copies all other entries, adds this one when collapsing, and assigns the whole list
            // back to Settings instead of changing the existing list.
            List<CollapsedGroup> list = [.. Settings.CollapsedGroups.Where(g =>
                g.Grouping != SelectedGrouping ||
                !string.Equals(g.GroupName, groupName, StringComparison.Ordinal))];

            if (collapsed)
            {
                list.Add(new CollapsedGroup { Grouping = SelectedGrouping, GroupName = groupName });
            }

            Settings.CollapsedGroups = list;
        }
        /// <summary>
        /// While true, clearing the selection is honoured instead of falling back to the last
        /// selected task.
        /// </summary>
        public bool NewTaskTitleHasFocus { get; set; }
        public bool SelectedTaskHasFollowUp => SelectedTaskItem?.FollowUpTaskId != null;

        /// <summary>
        /// The one task whose debounced write is still outstanding.
        /// </summary>
        private TaskItem _pendingSaveItem;
        private readonly DispatcherTimer _saveDebounceTimer = new() { Interval = TimeSpan.FromMilliseconds(500) };
        /// <summary>
        /// Changes to these properties are written at once; any other property, such as the title,
        /// goes through the 500 ms debounce.
        /// </summary>
        private static readonly HashSet<string> _immediateWriteProperties = ["Status", "DueDate", "Priority", "ReminderDate", "MovedReminder", "ReminderShown", "DeleteTaskOnFinish", "RecurrencePattern", "IsPendingFollowUp", "FollowUpTaskId"];

        /// <summary>
        /// The last non-null selection. The SelectedTaskItem setter uses it to undo deselections
        /// caused by view refreshes.
        /// </summary>
        private TaskItem _lastSelectedTaskItem;
        public TaskItem SelectedTaskItem
        {
            get { return _selectedTaskItem; }
            set
            {
                // A null assignment is replaced by the last selected task when that task is still
                // visible and the new-task box is not focused. A task that stays visible after a
                // status change therefore remains selected.
                if (value == null && _lastSelectedTaskItem != null && !NewTaskTitleHasFocus && TasksView?.Cast<TaskItem>().Contains(_lastSelectedTaskItem) == true) value = _lastSelectedTaskItem;
                else if (value != null) _lastSelectedTaskItem = value;
                // Notifications and the chain rebuild run even when the value is unchanged.
                SetProperty(ref _selectedTaskItem, value);
                OnPropertyChanged(nameof(AufgabenDetailsVisibility));
                OnPropertyChanged(nameof(SelectedTaskHasFollowUp));
                RebuildFollowUpChain();
            }
        }
        public ICommand SetDoneCommand { get; set; }
        public ICommand SetSelectedTasksDoneCommand { get; set; }
        public ICommand SetDoneWithFollowUpsCommand { get; set; }
        public Settings Settings { get; set; }
        public ICommand ShowSettingsCommand { get; set; }
        public ICommand ShowUpdateDialogCommand { get; set; }
        public ICommand ShowAboutCommand { get; set; }
        private UpdateService? _updateService;
        /// <summary>
        /// An update counts as available only when the service reports Ready.
        /// </summary>
        public bool HasUpdateAvailable => _updateService?.State == UpdateState.Ready;
        public string? AvailableUpdateVersion => _updateService?.AvailableUpdate?.Version;
        /// <summary>
        /// The subscription re-notifies the update flags on every state change of the service.
        /// </summary>
        public void SetUpdateService(UpdateService service)
        {
            _updateService = service;
            _updateService.StateChanged += () =>
            {
                OnPropertyChanged(nameof(HasUpdateAvailable));
                OnPropertyChanged(nameof(AvailableUpdateVersion));
            };
        }
        public List<AufgabenStatus> StatusOptions
        {
            get => _statusOptions;
            set => SetProperty(ref _statusOptions, value);
        }
        public bool HasTemplates => Templates.Count > 0;
        public bool IsTemplateFeatureAvailable => _templateRepository != null;

        public ICollectionView TasksView
        {
            get { return _tasksView; }
            private set
            {
                // Private so that only the constructor creates the view.
                _tasksView = value;
                OnPropertyChanged(nameof(TasksView));
            }
        }
        /// <summary>
        /// The date seen by the last tick of the refresh timer.
        /// </summary>
        private DateTime lastCheckedDate;
        private readonly DispatcherTimer _refreshViewTimer = new();
        /// <summary>
        /// The constructor subscribes to the instance present at that time; an instance assigned
        /// later is not subscribed.
        /// </summary>
        public ObservableCollection<TaskItem> SelectedItems { get; set; } = [];
        public ObservableCollection<TaskItem> Tasks { get; } = [];
        public ObservableCollection<TaskTemplate> Templates { get; } = [];
        public bool ViewIsLoaded { get; set; }
        /// <summary>
        /// Counts open tasks other than pending follow-ups, which matches the default filter.
        /// </summary>
        public int OpenTaskCount => Tasks.Count(t => t.IsOpen && !t.IsPendingFollowUp);
        public int TotalTaskCount => Tasks.Count(t => !t.IsPendingFollowUp);
        private DateTime? _newTaskDueDate;
        private TaskItem _selectedTaskItem;
        private string _selectedTagFilter;
        private string _newTaskTitle = string.Empty;
        private string _searchText = string.Empty;
        private ICollectionView _tasksView;
        private List<AufgabenStatus> _statusOptions = [];
        private readonly ITaskRepository _repo;
        private readonly ISettingsRepository _settingsRepository;
        private readonly ITaskTemplateRepository? _templateRepository;
        private readonly TagColorService _tagColorService;
        /// <summary>
        /// Length of the undo window after a delete.
        /// </summary>
        private readonly DispatcherTimer _undoClearTimer = new() { Interval = TimeSpan.FromSeconds(30) };
        /// <summary>
        /// Tasks from the latest delete, deepest follow-ups first; see DeleteSelectedTasks.
        /// </summary>
        private readonly List<TaskItem> _deletedTasksBuffer = [];
        private string? _newTaskPreviewDueDate;
        private string? _newTaskPreviewReminder;
        private string? _newTaskPreviewRecurrence;

        private void LoadSettings()
        {
            // Settings changes are saved from here on, and the full filter predicate replaces the
            // constructor's simple one.
            Settings.PropertyChanged += SettingsPropertyChanged;
            AktualisiereTasksViewFilter();
        }

        /// <summary>
        /// Central save and reaction hub for every task. Immediate properties write any pending
        /// debounced save at once together with their own task.
        /// </summary>
        private void OnTaskItemPropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            var taskItem = sender as TaskItem;
            // Expanding or collapsing steps is neither saved nor handled any further.
            if (e.PropertyName == "AreStepsExpanded")
            {
                return;
            }

            // Captured before any branch below changes the selection.
            var isSelectedTask = ReferenceEquals(SelectedTaskItem, taskItem);
            // An edit to a different task writes the pending one at once. Editing A and then B
            // within 500 ms saves A now and leaves B pending.
            if (_pendingSaveItem != null && !ReferenceEquals(_pendingSaveItem, taskItem))
                _repo.Update(_pendingSaveItem);
            // An immediate write of this task also covers its own pending text edits, since the
            // same object is written, so the pending slot can be cleared.
            if (_immediateWriteProperties.Contains(e.PropertyName ?? string.Empty))
            {
                _saveDebounceTimer.Stop();
                _pendingSaveItem = null;
                _repo.Update(taskItem);
            }
            else
            {
                _pendingSaveItem = taskItem;
                _saveDebounceTimer.Stop();
                _saveDebounceTimer.Start();
            }

            // Order matters: the follow-up is activated first, then the recurrence clones the
            // chain, and only then can the task be deleted. Any status other than Neu creates the
            // recurrence. The branch returns early, so the later checks and the column-width event
            // do not run for status changes.
            if (e.PropertyName == "Status")
            {
                if (taskItem != null && taskItem.Status == AufgabenStatus.Fertig && !_skipFollowUpActivation)
                {
                    ActivateFollowUpTask(taskItem);
                }
                if (taskItem != null && taskItem.Status != AufgabenStatus.Neu && taskItem.RecurrencePattern.Type != RecurrenceType.None)
                {
                    CreateNextTaskRecurrence(taskItem);
                }
                if (taskItem != null && taskItem.Status == AufgabenStatus.Fertig && taskItem.DeleteTaskOnFinish)
                {
                    DeleteTask(taskItem);
                }
                TasksView?.Refresh();
                OnPropertyChanged(nameof(OpenTaskCount));
                OnPropertyChanged(nameof(HasVisibleTasks));
                if (isSelectedTask)
                {
                    // The setter may keep the task selected if it is still visible.
                    SelectedTaskItem = null;
                }
                return;
            }

            if (e.PropertyName == "Tags")
            {
                NotifyAllTagsChanged();
            }

            // The follow-up commands' CanExecute depends on FollowUpTaskId, so a re-query is
            // forced.
            if (e.PropertyName == "FollowUpTaskId")
            {
                if (isSelectedTask)
                {
                    OnPropertyChanged(nameof(SelectedTaskHasFollowUp));
                }
                RebuildFollowUpChain();
                CommandManager.InvalidateRequerySuggested();
            }

            // A refresh re-sorts the task and may drop the selection, which is then restored if
            // the task is still shown. Pending follow-ups are not in the view, so they skip this.
            if (e.PropertyName == "DueDate" || e.PropertyName == "Priority")
            {
                if (taskItem?.IsPendingFollowUp != true)
                {
                    var selected = SelectedTaskItem;
                    TasksView?.Refresh();
                    if (selected != null && TasksView?.Cast<TaskItem>().Contains(selected) == true)
                    {
                        SelectedTaskItem = selected;
                    }
                }
            }

            // Any due date change re-applies the default reminder when that setting is on,
            // replacing a manually set reminder.
            if (e.PropertyName == "DueDate")
            {
                SetDefaultReminderTime(taskItem);
            }

            UpdateAutoWidthsColumns?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Creates a hidden follow-up with a one-minute offset and links it to the parent. Setting
        /// FollowUpTaskId last runs the handler on the parent, which writes the link at once and
        /// rebuilds the chain.
        /// </summary>
        public void AddFollowUpForTask(TaskItem parentTask)
        {
            if (parentTask.FollowUpTaskId.HasValue)
            {
                return;
            }

            var followUpTask = TasksFactory.CreateTaskItem($"{parentTask.Title} Folgeaufgabe");
            followUpTask.IsPendingFollowUp = true;
            followUpTask.IsFollowUpTask = true;
            followUpTask.FollowUpOffsetValue = 1;
            followUpTask.FollowUpOffsetUnit = FollowUpOffsetUnit.Minuten;
            followUpTask.FollowUpHasDueDate = true;
            followUpTask.DeleteTaskOnFinish = parentTask.DeleteTaskOnFinish;
            _repo.Add(followUpTask);
            Tasks.Add(followUpTask);
            followUpTask.PropertyChanged += OnTaskItemPropertyChanged;

            parentTask.FollowUpTaskId = followUpTask.TaskId;
        }

        /// <summary>
        /// Confirms first, then unlinks whichever task points at this one and deletes it and every
        /// task after it.
        /// </summary>
        public void RemoveFollowUpForTask(TaskItem? taskToRemove)
        {
            if (!DialogService.ShowConfirmationDialog(
            "Soll diese Folgeaufgabe und alle nachfolgenden Folgeaufgaben wirklich entfernt werden?",
            "Folgeaufgabe entfernen"))
            {
                return;
            }

            var parent = Tasks.FirstOrDefault(t => t.FollowUpTaskId == taskToRemove!.TaskId);
            if (parent != null)
            {
                parent.FollowUpTaskId = null;
            }
            DeleteFollowUpChain(taskToRemove!);
        }

        /// <summary>
        /// Follows FollowUpTaskId from the selected task and stops at an id that is not in Tasks.
        /// </summary>
        private void RebuildFollowUpChain()
        {
            SelectedFollowUpChain.Clear();
            if (SelectedTaskItem is null)
            {
                return;
            }

            var current = SelectedTaskItem;
            while (current.FollowUpTaskId.HasValue)
            {
                var followUp = Tasks.FirstOrDefault(t => t.TaskId == current.FollowUpTaskId);
                if (followUp is null)
                {
                    break;
                }

                SelectedFollowUpChain.Add(new FollowUpChainItemViewModel(followUp));
                current = followUp;
            }
        }
        /// <summary>
        /// Makes the completed task's follow-up visible. When it has a due date, that date is now
        /// plus its offset: "2" Stunden at 14:10 gives 16:10, and an unknown unit gives now.
        /// </summary>
        private void ActivateFollowUpTask(TaskItem completedTask)
        {
            if (!completedTask.FollowUpTaskId.HasValue)
                return;

            var followUpTask = Tasks.FirstOrDefault(t => t.TaskId == completedTask.FollowUpTaskId);
            if (followUpTask is null)
                return;

            followUpTask.IsPendingFollowUp = false;

            if (followUpTask.FollowUpHasDueDate)
            {
                var baseDate = DateTime.Now;
                var offset = followUpTask.FollowUpOffsetUnit switch
                {
                    FollowUpOffsetUnit.Minuten => TimeSpan.FromMinutes(followUpTask.FollowUpOffsetValue),
                    FollowUpOffsetUnit.Stunden => TimeSpan.FromHours(followUpTask.FollowUpOffsetValue),
                    FollowUpOffsetUnit.Tage => TimeSpan.FromDays(followUpTask.FollowUpOffsetValue),
                    FollowUpOffsetUnit.Wochen => TimeSpan.FromDays(followUpTask.FollowUpOffsetValue * 7),
                    _ => TimeSpan.Zero
                };
                var dueDate = baseDate.Add(offset);
                followUpTask.DueDate = dueDate;
                // Set after the due date, so it overrides any default reminder applied while the
                // due date change was handled. It is the due time only when the completed task had
                // a reminder; otherwise it is cleared.
                followUpTask.ReminderDate = completedTask.ReminderDate.HasValue ? dueDate : null;
            }

            _repo.Update(followUpTask);
            TasksView?.Refresh();
            OnPropertyChanged(nameof(OpenTaskCount));
            // The follow-up is no longer pending, so it now counts in the totals too.
            OnPropertyChanged(nameof(TotalTaskCount));
            OnPropertyChanged(nameof(NoTasksExist));
        }

        /// <summary>
        /// Deletes the given task and every task after it, following FollowUpTaskId until an id is
        /// not found.
        /// </summary>
        private void DeleteFollowUpChain(TaskItem followUp)
        {
            // Rekursiv das Kind zuerst löschen (Tiefensuche)
            if (followUp.FollowUpTaskId.HasValue)
            {
                var nextTask = Tasks.FirstOrDefault(t => t.TaskId == followUp.FollowUpTaskId);
                if (nextTask is not null)
                    DeleteFollowUpChain(nextTask);
            }
            DeleteTask(followUp);
        }

        /// <summary>
        /// Klont die Folgeaufgaben-Kette (rekursiv) und gibt die erste neue Folgeaufgabe zurück.
        /// Die geklonten Folgeaufgaben sind noch nicht aktiviert.
        /// </summary>
        private TaskItem CloneFollowUpChain(TaskItem followUp)
        {
            var cloned = followUp.Clone();
            // Every clone starts pending, even when the source follow-up is already active.
            cloned.IsPendingFollowUp = true;

            // The tail is cloned first so its new id exists before this clone links to it.
            if (followUp.FollowUpTaskId.HasValue)
            {
                var next = Tasks.FirstOrDefault(t => t.TaskId == followUp.FollowUpTaskId);
                if (next is not null)
                {
                    var clonedNext = CloneFollowUpChain(next);
                    cloned.FollowUpTaskId = clonedNext.TaskId;
                }
            }
            _repo.Add(cloned);
            Tasks.Add(cloned);
            _repo.Update(cloned);
            cloned.PropertyChanged += OnTaskItemPropertyChanged;
            return cloned;
        }

        /// <summary>
        /// Detaches handlers from the old instances before loading, so replaced objects stop
        /// saving. Clearing raises Reset on the view, which clears the selection after
        /// construction.
        /// </summary>
        private void ReloadTasks()
        {
            foreach (var task in Tasks)
            {
                task.PropertyChanged -= OnTaskItemPropertyChanged;
            }
            Tasks.Clear();
            foreach(var task in _repo.GetAll())
            {
                Tasks.Add(task);
                task.PropertyChanged += OnTaskItemPropertyChanged;
            }
        }

        /// <summary>
        /// Entfernt alle Folgeaufgaben, die von keiner Aufgabenkette erreichbar sind (verwaiste Folgeaufgaben).
        /// </summary>
        /// <returns>Titel der gelöschten Folgeaufgaben.</returns>
        public List<string> CleanupOrphanedFollowUps()
        {
            // _repo is null only on an instance made with the parameterless constructor.
            if (_repo == null)
            {
                return [];
            }

            var reachableIds = new HashSet<Guid>();
            // Walks each chain from every non-pending task. A failed HashSet.Add stops a walk at a
            // task already reached, which also ends any cycle.
            foreach (var root in Tasks.Where(t => !t.IsPendingFollowUp).ToList())
            {
                var current = root;
                while (current.FollowUpTaskId.HasValue)
                {
                    var next = Tasks.FirstOrDefault(t => t.TaskId == current.FollowUpTaskId);
                    if (next is null || !reachableIds.Add(next.TaskId))
                        break;
                    current = next;
                }
            }

            // Pending follow-ups that no walk reached are deleted, and their titles are returned.
            var orphans = Tasks.Where(t => t.IsPendingFollowUp && !reachableIds.Contains(t.TaskId)).ToList();
            var deletedTitles = new List<string>();
            foreach (var orphan in orphans)
            {
                deletedTitles.Add(orphan.Title);
                DeleteTask(orphan);
            }
            return deletedTitles;
        }

        /// <summary>
        /// Sets the reminder to the due date plus the configured time of day. If the due date is
        /// today and that reminder is already past, it is set one hour from now; for example, at
        /// 15:20 a reminder time of 09:00 gives 16:20.
        /// </summary>
        private void SetDefaultReminderTime(TaskItem taskItem)
        {
            // Does nothing when the setting is off or the task has no due date, so the existing
            // reminder stays.
            if (taskItem != null)
            {
                // Set a default reminder time
                if (taskItem.DueDate is not null && Settings.DefaultReminderOnDueDate)
                {
                    taskItem.ReminderDate = ((DateTime)taskItem.DueDate).Add(Settings.DefaultReminderTime);
                    if (((DateTime)taskItem.DueDate).Date == DateTime.Today)
                    {
                        if (taskItem.ReminderDate < DateTime.Now)
                            taskItem.ReminderDate = DateTime.Now.AddHours(1);
                    }
                }
            }
        }
        private void SetDone(TaskItem taskItem) => taskItem.CompleteTask();

        private void SetSelectedTasksDone()
        {
            // Only tasks that can still be completed are included, taken as a snapshot because
            // completion can remove tasks.
            foreach (var task in SelectedItems.OfType<TaskItem>().Where(CanExecuteSetDone).ToList())
            {
                task.CompleteTask();
            }
        }

        public void SetDoneWithFollowUps(TaskItem taskItem)
        {
            // The id is read before completion, which may delete the task or change the selection.
            var followUpId = taskItem.FollowUpTaskId;
            // The finally block resets the flag even if CompleteTask throws, so later completions
            // activate follow-ups again.
            _skipFollowUpActivation = true;
            try
            {
                taskItem.CompleteTask();
            }
            finally
            {
                _skipFollowUpActivation = false;
            }
            if (followUpId is not null)
            {
                var nextTask = Tasks.FirstOrDefault(t => t.TaskId == followUpId);
                if (nextTask is not null)
                    DeleteFollowUpChain(nextTask);
            }
        }
        /// <summary>
        /// Saves Settings on every property change. A ShowFinishedTasks change also reinstalls the
        /// filter, which refreshes the view.
        /// </summary>
        private void SettingsPropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            _settingsRepository.Save(Settings);

            if (e.PropertyName == nameof(Settings.ShowFinishedTasks))
            {
                AktualisiereTasksViewFilter();
                OnPropertyChanged(nameof(IsAnyFilterActive));
            }
        }

        private void TaskCollectionChanged(object? sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            // A Reset clears the selection, within the SelectedTaskItem fallback rule.
            if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Reset)
            {
                SelectedTaskItem = null;
            }
            else if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Add)
            {
                if (e.NewItems?.Count > 0)
                {
                    // Any task that appears in the view becomes selected; for a batch only the
                    // first one is.
                    SelectedTaskItem = e.NewItems[0] as TaskItem;
                }
            }

            OnPropertyChanged(nameof(HasVisibleTasks));
            OnPropertyChanged(nameof(OpenTaskCount));
            OnPropertyChanged(nameof(TotalTaskCount));
            OnPropertyChanged(nameof(NoTasksExist));
            UpdateAutoWidthsColumns?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Only tasks in Neu, Aktiv or Pausiert can be completed; anything that is not a TaskItem
        /// gives false.
        /// </summary>
        public bool CanExecuteSetDone(object? parameter)
        {
            return parameter is TaskItem taskItem && new[] {
                AufgabenStatus.Neu,
                AufgabenStatus.Aktiv,
                AufgabenStatus.Pausiert
            }.Contains(taskItem.Status);
        }

        public void ShowSettings()
        {
            // The dialog receives the repositories; when it returns true, the task list is
            // reloaded from the repository.
            if (DialogService.ShowSettingsDialog(_settingsRepository, Settings, _repo, _updateService))
            {
                ReloadTasks();
            }
        }

        private void ShowUpdateDialog()
        {
            if (_updateService is null)
            {
                return;
            }

            DialogService.ShowUpdateDialog(_updateService);
        }

        private void ShowAbout()
        {
            DialogService.ShowAboutDialog(Tasks);
        }
        
        private void ManageTags()
        {
            // The dialog works through these callbacks, and the tag lists are re-notified after it
            // closes.
            DialogService.ShowTagManagerDialog(
                GetTagsWithCount,
                RenameTagInAllTasks,
                DeleteTagFromAllTasks,
                GetTagColor,
                SetTagColor);
            NotifyAllTagsChanged();
        }

        /// <summary>
        /// Counts tasks per tag case-insensitively, without pending follow-ups. "Arbeit" on two
        /// tasks and "arbeit" on one give one entry with count 3, keyed by the spelling met first.
        /// </summary>
        private IEnumerable<(string tag, int count)> GetTagsWithCount()
            => Tasks.Where(t => !t.IsPendingFollowUp).SelectMany(t => t.TagsStorage)
                    .GroupBy(t => t, StringComparer.OrdinalIgnoreCase)
                    .Select(g => (tag: g.Key, count: g.Count()))
                    .OrderBy(x => x.tag);

        private void RenameTagInAllTasks(string oldTag, string newTag)
        {
            // Unlike the counts, this covers pending follow-ups too. The stored spelling is
            // removed, the new name added, and each task written explicitly.
            foreach (var task in Tasks.Where(t => t.TagsStorage.Contains(oldTag, StringComparer.OrdinalIgnoreCase)).ToList())
            {
                task.RemoveTag(task.TagsStorage.First(t => t.Equals(oldTag, StringComparison.OrdinalIgnoreCase)));
                task.AddTag(newTag);
                _repo.Update(task);
            }
            _tagColorService.RenameTag(oldTag, newTag);
            // An active filter on the old name follows the rename.
            if (!string.IsNullOrEmpty(SelectedTagFilter) && SelectedTagFilter.Equals(oldTag, StringComparison.OrdinalIgnoreCase))
                SelectedTagFilter = newTag;
            NotifyAllTagsChanged();
        }

        private void DeleteTagFromAllTasks(string tag)
        {
            // Removes the tag from every task that has it, pending follow-ups included, along with
            // its colour and an active filter on it.
            foreach (var task in Tasks.Where(t => t.TagsStorage.Contains(tag, StringComparer.OrdinalIgnoreCase)).ToList())
            {
                task.RemoveTag(task.TagsStorage.First(t => t.Equals(tag, StringComparison.OrdinalIgnoreCase)));
                _repo.Update(task);
            }
            _tagColorService.RemoveTag(tag);
            if (!string.IsNullOrEmpty(SelectedTagFilter) && SelectedTagFilter.Equals(tag, StringComparison.OrdinalIgnoreCase))
                SelectedTagFilter = null;
            NotifyAllTagsChanged();
        }
        
        /// <summary>
        /// Cleared first, so with no template repository the list stays empty. Otherwise templates
        /// are sorted by name, culture-aware and ignoring case.
        /// </summary>
        private void ReloadTemplates()
        {
            Templates.Clear();
            if (_templateRepository == null)
            {
                return;
            }

            foreach (var template in _templateRepository.GetAllTemplates().OrderBy(t => t.Name, StringComparer.CurrentCultureIgnoreCase))
            {
                Templates.Add(template);
            }
            OnPropertyChanged(nameof(HasTemplates));
        }

        private void SaveSelectedTaskAsTemplate()
        {
            if (_templateRepository == null || SelectedTaskItem == null)
            {
                return;
            }

            // The dialog receives IsTemplateNameTaken so it can reject names already in use.
            var templateName = DialogService.ShowTemplateNameDialog(SelectedTaskItem.Title, IsTemplateNameTaken);
            if (string.IsNullOrWhiteSpace(templateName))
            {
                return;
            }

            var template = TaskTemplate.FromTask(SelectedTaskItem, templateName);
            _templateRepository.AddTemplate(template);
            ReloadTemplates();
        }

        private bool IsTemplateNameTaken(string name)
        {
            // Compares the trimmed name case-insensitively with the loaded templates.
            return Templates.Any(t => t.Name.Equals(name.Trim(), StringComparison.OrdinalIgnoreCase));
        }

        private void CreateTaskFromTemplate(TaskTemplate? template)
        {
            if (template is null)
            {
                return;
            }

            var task = template.CreateTask();
            _repo.Add(task);
            Tasks.Add(task);
            task.PropertyChanged += OnTaskItemPropertyChanged;
            // The panel is re-enabled so the new task's details show.
            IsDetailsPanelEnabled = true;
            SelectedTaskItem = task;
            NotifyAllTagsChanged();
        }

        private void ManageTemplates()
        {
            // The dialog works through these callbacks, and the templates are reloaded after it
            // closes.
            DialogService.ShowTemplateManagerDialog(
                () => Templates.ToList(),
                CreateTaskFromTemplate,
                RenameTemplate,
                DeleteTemplate);
            ReloadTemplates();
        }

        private void RenameTemplate(TaskTemplate template, string newName)
        {
            if (_templateRepository == null || string.IsNullOrWhiteSpace(newName))
            {
                return;
            }
            // The name is trimmed before saving, matching the IsTemplateNameTaken comparison.
            template.Name = newName.Trim();
            _templateRepository.UpdateTemplate(template);
            ReloadTemplates();
        }

        private void DeleteTemplate(TaskTemplate template)
        {
            if (_templateRepository == null)
            {
                return;
            }

            _templateRepository.DeleteTemplate(template);
            ReloadTemplates();
        }

        private string GetTagColor(string tag) => _tagColorService.GetColor(tag);

        private void SetTagColor(string tag, string color)
        {
            _tagColorService.SetColor(tag, color);
            // Each task carrying the tag refreshes its tags so bound visuals pick up the new
            // colour.
            foreach (var task in Tasks.Where(t => t.TagsStorage.Contains(tag, StringComparer.OrdinalIgnoreCase)).ToList())
            {
                task.RefreshTags();
            }
        }
    }
}
