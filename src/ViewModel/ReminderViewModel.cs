using Aufgaben.Base;
using Aufgaben.Classes;
using Aufgaben.Model;
using Aufgaben.View;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace Aufgaben.ViewModel
{
    /// <summary>
    /// View model of the reminder window. It works on the same task instances as the main view,
    /// so the main view saves each change and handles follow-ups, series and deletion on finish.
    /// The commands take the task of the row they sit in; when that row is selected they act on
    /// all selected rows (ReminderView selects the row a control is clicked in).
    /// </summary>
    public class ReminderViewModel : ViewModelBase
    {
        private readonly ObservableCollection<TaskItem>? _allTasks;
        private readonly Action<TaskItem>? _setDoneWithFollowUps;
        private readonly Action<TaskItem>? _addFollowUp;
        private readonly Action<TaskItem>? _removeFollowUp;
        private ErinnerungVerschiebenZeitraum _selectedSnoozePeriod;

        public ReminderViewModel(Settings settings, ObservableCollection<TaskItem> dueReminders,
            ObservableCollection<TaskItem>? allTasks = null, Action<TaskItem>? setDoneWithFollowUps = null,
            Action<TaskItem>? addFollowUp = null, Action<TaskItem>? removeFollowUp = null)
        {
            Settings = settings;
            DueReminders = dueReminders;
            _allTasks = allTasks;
            _setDoneWithFollowUps = setDoneWithFollowUps;
            _addFollowUp = addFollowUp;
            _removeFollowUp = removeFollowUp;

            SnoozePeriods =
            [
                new("5 Minuten", TimeSpan.FromMinutes(5)),
                new("10 Minuten", TimeSpan.FromMinutes(10)),
                new("15 Minuten", TimeSpan.FromMinutes(15)),
                new("30 Minuten", TimeSpan.FromMinutes(30)),
                new("1 Stunde", TimeSpan.FromHours(1)),
                new("2 Stunden", TimeSpan.FromHours(2)),
                new("4 Stunden", TimeSpan.FromHours(4)),
                new("1 Tag", TimeSpan.FromDays(1)),
                new("1 Woche", TimeSpan.FromDays(7))
            ];
            // The default snooze time of the settings is preselected, added when it is no listed one.
            var defaultPeriod = SnoozePeriods.FirstOrDefault(p => p.Zeitraum == settings.DefaultReminderSnoozeTime);
            if (defaultPeriod is null)
            {
                defaultPeriod = new ErinnerungVerschiebenZeitraum($"{settings.DefaultReminderSnoozeTime.TotalMinutes:0} Minuten", settings.DefaultReminderSnoozeTime);
                SnoozePeriods.Insert(0, defaultPeriod);
            }
            _selectedSnoozePeriod = defaultPeriod;

            SnoozeCommand = new RelayCommand<TaskItem>(task => Snooze(task, SelectedSnoozePeriod.Zeitraum), task => Targets(task).Count > 0);
            SnoozeCustomCommand = new RelayCommand<TaskItem>(SnoozeCustom, task => Targets(task).Count > 0);
            DoneCommand = new RelayCommand<TaskItem>(task => ForEachTarget(task, t => t.CompleteTask()), task => Targets(task).Count > 0);
            // Like the main view's command: one task, the row's own, and only one with follow-ups.
            DoneWithFollowUpsCommand = new RelayCommand<TaskItem>(
                task => _setDoneWithFollowUps!(task!),
                task => _setDoneWithFollowUps != null && task?.FollowUpTaskId is not null);
            EditCommand = new RelayCommand<TaskItem>(Edit, task => task != null || SelectedItems.Count == 1);
        }

        public Settings Settings { get; }

        /// <summary>The due reminders (ReminderService keeps the list and its sorting).</summary>
        public ObservableCollection<TaskItem> DueReminders { get; }

        /// <summary>The selected rows, mirrored by ListViewSelectedItemsBehavior.</summary>
        public ObservableCollection<TaskItem> SelectedItems { get; } = [];

        public List<ErinnerungVerschiebenZeitraum> SnoozePeriods { get; }

        public ErinnerungVerschiebenZeitraum SelectedSnoozePeriod
        {
            get => _selectedSnoozePeriod;
            set => SetProperty(ref _selectedSnoozePeriod, value);
        }

        /// <summary>Snoozes by the selected snooze period.</summary>
        public ICommand SnoozeCommand { get; }

        /// <summary>Snoozes by a period entered in PostponeDueDateView (reminder mode).</summary>
        public ICommand SnoozeCustomCommand { get; }

        public ICommand DoneCommand { get; }

        /// <summary>Finishes the row's task and drops its follow-up chain, as in the main view.</summary>
        public ICommand DoneWithFollowUpsCommand { get; }

        /// <summary>Opens the task in EditTaskWindow, with follow-up editing.</summary>
        public ICommand EditCommand { get; }

        private List<TaskItem> Targets(TaskItem? task)
        {
            if (task is null || SelectedItems.Contains(task))
                return SelectedItems.ToList();
            return [task];
        }

        // A finished or snoozed task leaves DueReminders and the selection at once, so the
        // targets are copied first.
        private void ForEachTarget(TaskItem? task, Action<TaskItem> action)
        {
            foreach (var target in Targets(task))
                action(target);
        }

        private void Snooze(TaskItem? task, TimeSpan period) => ForEachTarget(task, t => t.MoveReminder(period));

        private void SnoozeCustom(TaskItem? task)
        {
            var targets = Targets(task);
            var view = new PostponeDueDateView(PostponeMode.Reminder) { Owner = ActiveWindow() };
            if (view.ShowDialog() != true) return;
            var period = DateHelper.GetPostponeOffset(view.PostponeValue, view.PostponeUnit);
            foreach (var target in targets)
                target.MoveReminder(period);
        }

        private void Edit(TaskItem? task)
        {
            task ??= SelectedItems.FirstOrDefault();
            if (task is null) return;
            var window = new EditTaskWindow { TaskItem = task, Owner = ActiveWindow() };
            window.AufgabenDetailsView.Settings = Settings;
            window.AufgabenDetailsView.DialogService = new DialogService(window);
            if (_allTasks is not null && _addFollowUp is not null && _removeFollowUp is not null)
                window.InitializeFollowUpEditing(_allTasks, _addFollowUp, _removeFollowUp);
            window.ShowDialog();
        }

        private static Window? ActiveWindow() =>
            Application.Current?.Windows.OfType<Window>().FirstOrDefault(w => w.IsActive) ?? Application.Current?.MainWindow;
    }
}
