/*
 * Provides a task-editing window that serves as its own data context: the caller sets TaskItem,
 * then calls InitializeFollowUpEditing with the full task list and the add and remove callbacks.
 * That call enables both commands, fills the details view's tag list and builds FollowUpChain by
 * following FollowUpTaskId links from the edited task through the task list. Each command runs its
 * callback and then rebuilds the chain. The TaskItem setter does not rebuild the chain, so
 * TaskItem must be set before InitializeFollowUpEditing or the chain stays empty.
 */
using System.Collections.ObjectModel;
using System.Windows.Input;
using Aufgaben.Model;
using Aufgaben.Base;
using Aufgaben.ViewModel;

namespace Aufgaben.View
{
    public partial class EditTaskWindow : ViewModelWindowBase
    {
        /// <summary>
        /// These stay null until InitializeFollowUpEditing runs, and both commands report
        /// CanExecute false until then.
        /// </summary>
        private ObservableCollection<TaskItem>? _allTasks;
        private Action<TaskItem>? _addFollowUp;
        private Action<TaskItem>? _removeFollowUp;

        public ObservableCollection<FollowUpChainItemViewModel> FollowUpChain { get; } = [];

        public EditTaskWindow()
        {
            InitializeComponent();
            DataContext = this;
            // A follow-up can be added only to a task that has none yet, so each task links to at
            // most one direct follow-up and the chain stays a single line.
            AddFollowUpForTaskCommand = new RelayCommand<TaskItem>(OnAddFollowUp, parent =>
                _addFollowUp != null && parent != null && !parent.FollowUpTaskId.HasValue);
            RemoveFollowUpForTaskCommand = new RelayCommand<TaskItem>(OnRemoveFollowUp, followUp =>
                _removeFollowUp != null && followUp != null);
        }

        private TaskItem? _taskItem;

        /// <summary>
        /// Mutable task the view edits. Set after construction, so the change is raised for the
        /// details view's binding.
        /// </summary>
        public TaskItem? TaskItem { get => _taskItem; set => SetProperty(ref _taskItem, value); }

        public ICommand AddFollowUpForTaskCommand { get; }
        public ICommand RemoveFollowUpForTaskCommand { get; }

        public void InitializeFollowUpEditing(ObservableCollection<TaskItem> allTasks, Action<TaskItem> addFollowUp, Action<TaskItem> removeFollowUp)
        {
            _allTasks = allTasks;
            _addFollowUp = addFollowUp;
            _removeFollowUp = removeFollowUp;
            // The tag list below skips pending follow-ups and merges tags case-insensitively, so
            // "Work" and "work" give one entry.
            RebuildFollowUpChain();

            // Pass all existing tags to the details view.
            AufgabenDetailsView.AllTags = allTasks != null
                ? allTasks.Where(t => !t.IsPendingFollowUp)
                           .SelectMany(t => t.TagsStorage)
                           .Distinct(StringComparer.OrdinalIgnoreCase)
                           .OrderBy(t => t)
                           .ToList()
                : null;
        }

        private void OnAddFollowUp(TaskItem? parentTask)
        {
            if (parentTask == null) return;
            // The callback is expected to change the shared task list, and the rebuild afterwards
            // makes the chain show that change.
            _addFollowUp?.Invoke(parentTask);
            RebuildFollowUpChain();
        }

        private void OnRemoveFollowUp(TaskItem? taskToRemove)
        {
            if (taskToRemove == null) return;
            _removeFollowUp?.Invoke(taskToRemove);
            RebuildFollowUpChain();
        }

        private void RebuildFollowUpChain()
        {
            FollowUpChain.Clear();
            if (TaskItem == null || _allTasks == null) return;
            var current = TaskItem;
            // For A linking to B and B linking to C, the chain becomes [B, C], and the edited task
            // itself is never included.
            while (current.FollowUpTaskId.HasValue)
            {
                var followUp = _allTasks.FirstOrDefault(t => t.TaskId == current.FollowUpTaskId);
                // A follow-up id with no matching task ends the walk, so the chain shows only the
                // links it could resolve.
                if (followUp == null) break;
                FollowUpChain.Add(new FollowUpChainItemViewModel(followUp));
                current = followUp;
            }
        }
    }
}
