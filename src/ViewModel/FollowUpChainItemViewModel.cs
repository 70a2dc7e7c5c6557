using Aufgaben.Base;
using Aufgaben.Model;

namespace Aufgaben.ViewModel
{
    /// <summary>
    /// Read-only UI wrapper around a <see cref="TaskItem"/> that participates
    /// in the follow-up chain of the task currently shown by the editor.
    /// </summary>
    public class FollowUpChainItemViewModel : ViewModelBase
    {
        public FollowUpChainItemViewModel(TaskItem task)
        {
            Task = task;
        }

        /// <summary>
        /// Set only in the constructor; the wrapper raises no change notifications for the wrapped
        /// task.
        /// </summary>
        public TaskItem Task { get; }
    }
}
