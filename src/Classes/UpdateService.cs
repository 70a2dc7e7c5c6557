using Aufgaben.Model;
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;

namespace Aufgaben.Classes
{
    /// <summary>Where the update service stands; every change raises <see cref="UpdateService.StateChanged"/>.</summary>
    public enum UpdateState
    {
        Idle,
        Checking,
        Downloading,
        Ready,
        Error
    }

    public enum UpdateCheckResult
    {
        UpdateFound,
        NoUpdateAvailable,
        NotConfigured,
        Error
    }

    /// <summary>
    /// The update manifest at the update URL, a JSON object such as
    /// {"version": "1.2.0", "releaseDate": "01.03.2026", "releaseNotes": "...", "downloadUrl": "https://.../Setup.exe"}.
    /// </summary>
    public class UpdateManifest
    {
        public string Version { get; set; } = string.Empty;
        public string? ReleaseDate { get; set; }
        public string? ReleaseNotes { get; set; }
        public string? DownloadUrl { get; set; }
    }

    /// <summary>
    /// Checks the update manifest, downloads the installer of a newer version and starts it.
    /// The update URL is "UpdateUrl" in aufgaben.config.json beside the program where that file
    /// exists, else <see cref="AppConfig.ActiveUpdateUrl"/>.
    /// </summary>
    public class UpdateService
    {
        public const string ConfigFileName = "aufgaben.config.json";

        private static readonly HttpClient Http = new();
        private static readonly JsonSerializerOptions JsonOptions = new() { PropertyNameCaseInsensitive = true };

        private readonly Settings? _settings;
        private CancellationTokenSource? _downloadCancellation;
        private string? _downloadedFile;

        public UpdateService(Settings? settings)
        {
            _settings = settings;
        }

        public UpdateState State { get; private set; } = UpdateState.Idle;

        public UpdateManifest? AvailableUpdate { get; private set; }

        /// <summary>Download progress in percent (0 – 100).</summary>
        public int DownloadProgress { get; private set; }

        public string? ErrorMessage { get; private set; }

        public event Action? StateChanged;

        /// <summary>
        /// The check at start: runs once the interval since the last check has passed, skips the
        /// version the user ignored and downloads a newer one in the background, so the main
        /// window can offer it once it is ready.
        /// </summary>
        public async Task CheckAsync()
        {
            if (_settings is not null &&
                DateTime.Now - _settings.LastUpdateCheck < TimeSpan.FromDays(_settings.UpdateCheckIntervalDays))
                return;
            if (await CheckCoreAsync(honourIgnoredVersion: true) == UpdateCheckResult.UpdateFound && State == UpdateState.Idle)
                await StartDownloadAsync();
        }

        /// <summary>
        /// The check the user asks for: ignores interval and ignored version. A newer version
        /// starts downloading at once, so the update window shows its progress.
        /// </summary>
        public async Task<UpdateCheckResult> CheckNowAsync()
        {
            var result = await CheckCoreAsync(honourIgnoredVersion: false);
            if (result == UpdateCheckResult.UpdateFound && State == UpdateState.Idle)
                _ = StartDownloadAsync();
            return result;
        }

        /// <summary>
        /// Downloads the installer of <see cref="AvailableUpdate"/> into the temp folder, reporting
        /// progress; ends in Ready, or in Error with <see cref="ErrorMessage"/>.
        /// </summary>
        public async Task StartDownloadAsync()
        {
            var url = AvailableUpdate?.DownloadUrl;
            if (string.IsNullOrWhiteSpace(url))
            {
                ErrorMessage = "Es liegt kein Update zum Herunterladen vor.";
                SetState(UpdateState.Error);
                return;
            }

            _downloadCancellation?.Cancel();
            var cancellation = _downloadCancellation = new CancellationTokenSource();
            DownloadProgress = 0;
            ErrorMessage = null;
            SetState(UpdateState.Downloading);
            try
            {
                var fileName = Path.GetFileName(new Uri(url).LocalPath);
                var folder = Path.Combine(Path.GetTempPath(), "PSST-Aufgaben-Update");
                Directory.CreateDirectory(folder);
                var target = Path.Combine(folder, string.IsNullOrEmpty(fileName) ? "AufgabenSetup.exe" : fileName);

                using var response = await Http.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, cancellation.Token);
                response.EnsureSuccessStatusCode();
                var total = response.Content.Headers.ContentLength;
                await using (var source = await response.Content.ReadAsStreamAsync(cancellation.Token))
                await using (var file = File.Create(target))
                {
                    var buffer = new byte[81920];
                    long received = 0;
                    int read;
                    while ((read = await source.ReadAsync(buffer, cancellation.Token)) > 0)
                    {
                        await file.WriteAsync(buffer.AsMemory(0, read), cancellation.Token);
                        received += read;
                        if (total > 0 && (int)(received * 100 / total.Value) is var percent && percent != DownloadProgress)
                        {
                            DownloadProgress = percent;
                            StateChanged?.Invoke();
                        }
                    }
                }

                _downloadedFile = target;
                DownloadProgress = 100;
                SetState(UpdateState.Ready);
            }
            catch (OperationCanceledException) when (cancellation.IsCancellationRequested)
            {
                // Stopped by IgnoreCurrentVersion or a newer download; that one sets the state.
            }
            catch (Exception ex)
            {
                ErrorMessage = "Das Update konnte nicht heruntergeladen werden: " + ex.Message;
                SetState(UpdateState.Error);
            }
        }

        /// <summary>
        /// Remembers the available version as ignored, so the check at start skips it, and drops
        /// the update.
        /// </summary>
        public void IgnoreCurrentVersion()
        {
            if (AvailableUpdate is null) return;
            if (_settings is not null) _settings.IgnoredUpdateVersion = AvailableUpdate.Version;
            _downloadCancellation?.Cancel();
            AvailableUpdate = null;
            _downloadedFile = null;
            SetState(UpdateState.Idle);
        }

        /// <summary>Starts the downloaded installer and ends the program.</summary>
        public void LaunchAndClose()
        {
            if (State != UpdateState.Ready || _downloadedFile is null) return;
            Process.Start(new ProcessStartInfo(_downloadedFile) { UseShellExecute = true });
            System.Windows.Application.Current?.Shutdown();
        }

        private async Task<UpdateCheckResult> CheckCoreAsync(bool honourIgnoredVersion)
        {
            string? url;
            try
            {
                url = ReadConfig("UpdateUrl", AppConfig.HasUpdateUrl ? AppConfig.ActiveUpdateUrl : null, null);
            }
            catch (Exception ex)
            {
                return Fail($"{ConfigFileName} konnte nicht gelesen werden: {ex.Message}");
            }
            if (string.IsNullOrWhiteSpace(url))
                return UpdateCheckResult.NotConfigured;

            var previousState = State;
            var previousVersion = AvailableUpdate?.Version;
            ErrorMessage = null;
            SetState(UpdateState.Checking);
            UpdateManifest? manifest;
            try
            {
                manifest = JsonSerializer.Deserialize<UpdateManifest>(await Http.GetStringAsync(url), JsonOptions);
            }
            catch (Exception ex)
            {
                return Fail("Die Update-Informationen konnten nicht geladen werden: " + ex.Message);
            }
            if (manifest is null || !System.Version.TryParse(manifest.Version, out var offered) || string.IsNullOrWhiteSpace(manifest.DownloadUrl))
                return Fail("Die Update-Informationen sind unvollständig.");

            if (_settings is not null) _settings.LastUpdateCheck = DateTime.Now;

            var current = typeof(UpdateService).Assembly.GetName().Version ?? new System.Version(0, 0);
            var ignored = honourIgnoredVersion && manifest.Version == _settings?.IgnoredUpdateVersion;
            if (Normalize(offered) <= Normalize(current) || ignored)
            {
                SetState(UpdateState.Idle);
                return UpdateCheckResult.NoUpdateAvailable;
            }

            // A version already downloading or downloaded keeps that state; a new one (Idle) is
            // downloaded by the caller.
            var sameVersion = previousVersion == manifest.Version && previousState is (UpdateState.Downloading or UpdateState.Ready);
            if (!sameVersion) _downloadedFile = null;
            AvailableUpdate = manifest;
            SetState(sameVersion ? previousState : UpdateState.Idle);
            return UpdateCheckResult.UpdateFound;
        }

        /// <summary>
        /// The value of <paramref name="key"/> in aufgaben.config.json beside the program where the
        /// file names it; <paramref name="withoutFile"/> where there is no such file, else
        /// <paramref name="withoutKey"/>. "UpdateUrl" empty or missing there: not configured.
        /// </summary>
        internal static string? ReadConfig(string key, string? withoutFile, string? withoutKey)
        {
            var path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigFileName);
            if (!File.Exists(path))
                return withoutFile;
            using var document = JsonDocument.Parse(File.ReadAllText(path));
            foreach (var property in document.RootElement.EnumerateObject())
            {
                if (string.Equals(property.Name, key, StringComparison.OrdinalIgnoreCase) &&
                    property.Value.ValueKind == JsonValueKind.String)
                    return property.Value.GetString();
            }
            return withoutKey;
        }

        private UpdateCheckResult Fail(string message)
        {
            ErrorMessage = message;
            SetState(UpdateState.Error);
            return UpdateCheckResult.Error;
        }

        private static System.Version Normalize(System.Version v) =>
            new(v.Major, v.Minor, Math.Max(v.Build, 0), Math.Max(v.Revision, 0));

        private void SetState(UpdateState state)
        {
            State = state;
            StateChanged?.Invoke();
        }
    }
}
