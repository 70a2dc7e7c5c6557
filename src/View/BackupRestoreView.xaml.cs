/*
 * Lets the user choose a backup to restore or, if a restore is already pending, ask to discard it.
 * Either choice sets DialogResult to true, and the caller reads SelectedBackup or
 * DiscardPendingRestoreRequested to learn which one was made.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Aufgaben.Classes;

namespace Aufgaben.View
{
	public partial class BackupRestoreView : Window
	{
		public BackupRestoreView(
			IReadOnlyList<BackupEntry> backups,
			bool hasPendingRestore)
		{
			InitializeComponent();

			ListViewBackups.ItemsSource = backups;

			// These controls are made visible only when a restore is already pending.
			if (hasPendingRestore)
			{
				BorderPendingHint.Visibility = Visibility.Visible;
				ButtonDiscardPending.Visibility = Visibility.Visible;
			}
		}

		public BackupEntry? SelectedBackup { get; private set; }

		public bool DiscardPendingRestoreRequested { get; private set; }

		private void ListViewBackups_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			// Clearing the selection disables Restore again.
			ButtonRestore.IsEnabled = ListViewBackups.SelectedItem is BackupEntry;
		}

		private void ListViewBackups_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			if (ListViewBackups.SelectedItem is BackupEntry)
			{
				ConfirmSelection();
			}
		}

		private void ButtonRestore_Click(object sender, RoutedEventArgs e)
		{
			ConfirmSelection();
		}

		private void ButtonDiscardPending_Click(object sender, RoutedEventArgs e)
		{
			DiscardPendingRestoreRequested = true;
			DialogResult = true;
		}

		private void ConfirmSelection()
		{
			// With nothing selected, SelectedBackup stays null and the dialog stays open.
			if (ListViewBackups.SelectedItem is not BackupEntry entry)
			{
				return;
			}

			SelectedBackup = entry;
			DialogResult = true;
		}
	}
}
