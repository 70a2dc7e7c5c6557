using Aufgaben.Base;
using Aufgaben.Classes;
using System.Windows;
using System.Windows.Input;

namespace Aufgaben.View
{
	/// <summary>
	/// View model for the update notification window. Exposes formatted strings and
	/// visibility flags that let XAML switch between the update states
	/// (Downloading, Ready, Error), and provides commands to install, retry, defer,
	/// or skip the available version.
	/// </summary>
	public class UpdateViewModel : ViewModelBase
	{
		private readonly UpdateService _service;
		private readonly Window _window;

		/// <summary>
		/// Creates the view model and wires up the commands and state-change handler.
		/// </summary>
		/// <param name="service">The update service that owns the download lifecycle.</param>
		/// <param name="window">The window hosting the UI, used to close the window after user actions.</param>
		public UpdateViewModel(UpdateService service, Window window)
		{
			_service = service;
			_window = window;

			// The CanExecute predicates are re-evaluated through
			// CommandManager.InvalidateRequerySuggested in OnStateChanged.
			InstallCommand = new RelayCommand(ExecuteInstall, () => _service.State == UpdateState.Ready);
			// Retry restarts the whole download; progress and error state arrive through
			// StateChanged.
			RetryCommand = new RelayCommand(async () => await _service.StartDownloadAsync(), () => _service.State == UpdateState.Error);
			// Later only closes the window and leaves the version eligible for the next check.
			LaterCommand = new RelayCommand(() => _window.Close());
			IgnoreCommand = new RelayCommand(() =>
			{
				_service.IgnoreCurrentVersion();
				_window.Close();
			});

			_service.StateChanged += OnStateChanged;
		}

		/// <summary>Formatted window title showing the available version number.</summary>
		public string Title => _service.AvailableUpdate != null
			? $"Version {_service.AvailableUpdate.Version} verfügbar"
			: "Update verfügbar";

		/// <summary>Formatted release date string, or an empty string when no date is available.</summary>
		public string ReleaseDate
		{
			get
			{
				var d = _service.AvailableUpdate?.ReleaseDate;
				// An empty release date yields an empty string, so the bound text shows nothing
				// instead of a bare label.
				return d != null && d.Length > 0 ? $"Veröffentlicht: {d}" : string.Empty;
			}
		}

		/// <summary>Raw release notes text of the available update.</summary>
		public string ReleaseNotes => _service.AvailableUpdate?.ReleaseNotes ?? string.Empty;

		/// <summary>Current download progress percentage (0 – 100).</summary>
		public int DownloadProgress => _service.DownloadProgress;

		/// <summary>Human-readable error message reported by the update service.</summary>
		public string ErrorMessage => _service.ErrorMessage;

		/// <summary>Visibility of the download-in-progress panel.</summary>
		public Visibility DownloadingVisibility => _service.State == UpdateState.Downloading ? Visibility.Visible : Visibility.Collapsed;

		/// <summary>Visibility of the error banner panel.</summary>
		public Visibility ErrorVisibility => _service.State == UpdateState.Error ? Visibility.Visible : Visibility.Collapsed;

		/// <summary>Visibility of the install button.</summary>
		public Visibility InstallButtonVisibility => _service.State == UpdateState.Ready ? Visibility.Visible : Visibility.Collapsed;

		/// <summary>Visibility of the retry button shown alongside the error banner.</summary>
		public Visibility RetryButtonVisibility => _service.State == UpdateState.Error ? Visibility.Visible : Visibility.Collapsed;

		/// <summary>Command that applies the downloaded update via the update service.</summary>
		public RelayCommand InstallCommand { get; }

		/// <summary>Command that retries a failed download by calling <see cref="UpdateService.StartDownloadAsync"/>.</summary>
		public RelayCommand RetryCommand { get; }

		/// <summary>Command that closes the window.</summary>
		public RelayCommand LaterCommand { get; }

		/// <summary>Command that ignores the current version and closes the window.</summary>
		public RelayCommand IgnoreCommand { get; }

		private void ExecuteInstall()
		{
			// Unsubscribing first stops state changes raised while the installer launches and the
			// app shuts down from dispatching to a UI being torn down.
			_service.StateChanged -= OnStateChanged;
			_service.LaunchAndClose();
		}

		/// <summary>
		/// Invoked by <see cref="UpdateService.StateChanged"/> and re-dispatched
		/// to the UI thread to update all bound properties.
		/// </summary>
		private void OnStateChanged()
		{
			// StateChanged can be raised from a download thread, so property notifications are
			// marshalled to the UI thread; Invoke blocks the caller until they finish.
			Application.Current.Dispatcher.Invoke(() =>
			{
				// Title, ReleaseDate and ReleaseNotes are not raised here, so they are bound once
				// and expected not to change while the window is open.
				OnPropertyChanged(nameof(DownloadProgress));
				OnPropertyChanged(nameof(ErrorMessage));
				OnPropertyChanged(nameof(DownloadingVisibility));
				OnPropertyChanged(nameof(ErrorVisibility));
				OnPropertyChanged(nameof(InstallButtonVisibility));
				OnPropertyChanged(nameof(RetryButtonVisibility));
				CommandManager.InvalidateRequerySuggested();
			});
		}
	}
}
