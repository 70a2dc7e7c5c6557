using System.Collections.ObjectModel;
using Aufgaben.Model;
using Aufgaben.ViewModel;
using Xunit;

namespace Aufgaben.Tests;

public class ReminderViewModelTests
{
    [Fact]
    public void SnoozeAndDone_ActOnTheRowOrOnTheSelection()
    {
        TaskItem Due(string title) => new() { Title = title, ReminderDate = DateTime.Now.AddMinutes(-5) };
        var (a, b, c) = (Due("a"), Due("b"), Due("c"));
        c.FollowUpTaskId = Guid.NewGuid();
        var doneWithFollowUps = new List<TaskItem>();
        var settings = new Settings { DefaultReminderSnoozeTime = TimeSpan.FromMinutes(25) };
        var vm = new ReminderViewModel(settings, new ObservableCollection<TaskItem> { a, b, c }, setDoneWithFollowUps: doneWithFollowUps.Add);
        vm.SelectedItems.Add(b);
        vm.SelectedItems.Add(c);

        // The settings' snooze time is preselected; a row that is not selected is snoozed alone.
        Assert.Equal(TimeSpan.FromMinutes(25), vm.SelectedSnoozePeriod.Zeitraum);
        vm.SnoozeCommand.Execute(a);
        Assert.False(a.HasDueReminder);
        Assert.InRange(a.MovedReminder!.Value, DateTime.Now.AddMinutes(24), DateTime.Now.AddMinutes(26));
        Assert.True(b.HasDueReminder);

        // Done with follow-ups takes only its own row, one that has follow-ups; the bottom button
        // (no row) acts on the selection.
        Assert.False(vm.DoneWithFollowUpsCommand.CanExecute(b));
        vm.DoneWithFollowUpsCommand.Execute(c);
        Assert.Equal([c], doneWithFollowUps);
        vm.DoneCommand.Execute(null);
        Assert.Equal((AufgabenStatus.Fertig, AufgabenStatus.Fertig, AufgabenStatus.Neu), (b.Status, c.Status, a.Status));
    }
}
