/*
 * Runs UpdateService against a small HTTP server inside the test. The server answers each request
 * from the _files table, which each test fills with a manifest and possibly other files. The
 * constructor starts the server and writes the config file, and Dispose closes the server and
 * deletes that file. Sharing one xUnit collection, named after the config file, keeps these tests
 * from running in parallel while they use that single file.
 */
using System.Net;
using System.Net.Sockets;
using System.Text;
using Aufgaben.Classes;
using Aufgaben.Model;
using Xunit;

namespace Aufgaben.Tests;

/// <summary>
/// The update check and download against a manifest and an installer served on 127.0.0.1 by
/// the test, with the address set in aufgaben.config.json beside the program.
/// </summary>
[Collection(UpdateService.ConfigFileName)]
public sealed class UpdateServiceTests : IDisposable
{
    /// <summary>
    /// The config file goes in the folder the test binaries run from.
    /// </summary>
    private static readonly string ConfigPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, UpdateService.ConfigFileName);
    private readonly HttpListener _listener = new();
    /// <summary>
    /// Maps a request path to the status and body to send. A path missing from the table gets a 404
    /// with an empty body.
    /// </summary>
    private readonly Dictionary<string, (int Status, byte[] Body)> _files = new();
    private readonly string _baseUrl;
    /// <summary>
    /// A 300,000-byte body whose bytes repeat 0 to 255. It is compared byte for byte after the
    /// download.
    /// </summary>
    private readonly byte[] _installer = Enumerable.Range(0, 300_000).Select(i => (byte)i).ToArray();

    public UpdateServiceTests()
    {
        // Binding to port 0 lets the system choose a free loopback port. The port is read,
        // released again and then given to the HttpListener.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        _baseUrl = $"http://127.0.0.1:{port}/";
        _listener.Prefixes.Add(_baseUrl);
        _listener.Start();
        // Serve is not awaited; it runs until the listener is closed in Dispose.
        _ = Task.Run(Serve);
        _files["/setup.exe"] = (200, _installer);
        WriteConfig(_baseUrl + "update.json");
    }

    public void Dispose()
    {
        _listener.Close();
        File.Delete(ConfigPath);
    }

    private async Task Serve()
    {
        while (_listener.IsListening)
        {
            HttpListenerContext context;
            // GetContextAsync throws once the listener is closed, and the catch then ends the
            // loop.
            try { context = await _listener.GetContextAsync(); }
            catch { return; }
            // Lookup is by AbsolutePath, so any query string is ignored.
            var (status, body) = _files.TryGetValue(context.Request.Url!.AbsolutePath, out var file) ? file : (404, []);
            context.Response.StatusCode = status;
            context.Response.ContentLength64 = body.Length;
            await context.Response.OutputStream.WriteAsync(body);
            context.Response.Close();
        }
    }

    /// <summary>
    /// The doubled braces write the literal braces of the JSON object.
    /// </summary>
    private static void WriteConfig(string url) => File.WriteAllText(ConfigPath, $"{{ \"UpdateUrl\": \"{url}\" }}");

    /// <summary>
    /// The manifest's downloadUrl is an absolute address under the server's base URL, pointing at
    /// setup.exe by default.
    /// </summary>
    private void Manifest(string version, string download = "setup.exe") =>
        _files["/update.json"] = (200, Encoding.UTF8.GetBytes(
            $"{{\"version\":\"{version}\",\"releaseDate\":\"01.03.2030\",\"releaseNotes\":\"Neu: alles\",\"downloadUrl\":\"{_baseUrl}{download}\"}}"));

    private static async Task WaitForState(UpdateService service, UpdateState state)
    {
        // Polls up to 200 times every 50 ms, about 10 seconds, then asserts, so a timeout fails
        // showing the actual state.
        for (var i = 0; i < 200 && service.State != state; i++) await Task.Delay(50);
        Assert.Equal(state, service.State);
    }

    [Fact]
    public async Task CheckNow_FindsNewerVersion_AndDownloadsTheInstaller()
    {
        Manifest("99.1");
        var settings = new Settings();
        var service = new UpdateService(settings);
        var progress = new List<int>();
        // The value of DownloadProgress is recorded at every state change, so that values between
        // 0 and 100 can be checked afterwards.
        service.StateChanged += () => progress.Add(service.DownloadProgress);

        // CheckNowAsync returns once the manifest shows a newer version. The download goes on
        // afterwards, so the test waits for Ready.
        Assert.Equal(UpdateCheckResult.UpdateFound, await service.CheckNowAsync());
        Assert.Equal(("99.1", "01.03.2030", "Neu: alles"),
            (service.AvailableUpdate!.Version, service.AvailableUpdate.ReleaseDate, service.AvailableUpdate.ReleaseNotes));
        await WaitForState(service, UpdateState.Ready);

        Assert.Equal(100, service.DownloadProgress);
        Assert.Contains(progress, p => p is > 0 and < 100);
        // The installer is written to a fixed subfolder of the temp folder, under the file name
        // from the download address.
        Assert.Equal(_installer, File.ReadAllBytes(Path.Combine(Path.GetTempPath(), "PSST-Aufgaben-Update", "setup.exe")));
        Assert.True(settings.LastUpdateCheck > DateTime.Now.AddMinutes(-1));
    }

    [Fact]
    public async Task CheckNow_ReportsNoneNewer_NotConfigured_AndErrors()
    {
        var service = new UpdateService(new Settings());

        Manifest("0.0.1");
        // An older version gives NoUpdateAvailable and leaves AvailableUpdate null.
        Assert.Equal(UpdateCheckResult.NoUpdateAvailable, await service.CheckNowAsync());
        Assert.Null(service.AvailableUpdate);

        _files["/update.json"] = (500, []);
        // An HTTP 500 for the manifest gives Error as the result and as the state, with a message
        // set.
        Assert.Equal(UpdateCheckResult.Error, await service.CheckNowAsync());
        Assert.Equal(UpdateState.Error, service.State);
        Assert.False(string.IsNullOrEmpty(service.ErrorMessage));

        // A failed download ends in Error with its message; Retry downloads again.
        Manifest("99.1", download: "missing.exe");
        // The check itself still succeeds. Only the download then fails, and its message holds the
        // 404.
        Assert.Equal(UpdateCheckResult.UpdateFound, await service.CheckNowAsync());
        await WaitForState(service, UpdateState.Error);
        Assert.Contains("404", service.ErrorMessage);

        // An empty UpdateUrl in the config gives NotConfigured.
        WriteConfig("");
        Assert.Equal(UpdateCheckResult.NotConfigured, await service.CheckNowAsync());
    }

    [Fact]
    public async Task CheckAtStart_HonoursIntervalAndIgnoredVersion()
    {
        Manifest("99.1");
        var settings = new Settings { UpdateCheckIntervalDays = 7, LastUpdateCheck = DateTime.Now.AddDays(-2) };
        var service = new UpdateService(settings);

        // The last check was 2 days ago with a 7-day interval, so CheckAsync does not check and
        // finds no update.
        await service.CheckAsync();
        Assert.Null(service.AvailableUpdate);

        settings.LastUpdateCheck = DateTime.Now.AddDays(-8);
        settings.IgnoredUpdateVersion = "99.1";
        // After 8 days the check runs and stamps LastUpdateCheck, but the ignored version yields
        // no AvailableUpdate.
        await service.CheckAsync();
        Assert.Null(service.AvailableUpdate);
        Assert.True(settings.LastUpdateCheck > DateTime.Now.AddMinutes(-1));

        Manifest("99.2");
        settings.LastUpdateCheck = DateTime.MinValue;
        // DateTime.MinValue forces a check. A version newer than the ignored one is downloaded,
        // and the test expects Ready as soon as CheckAsync returns.
        await service.CheckAsync();
        Assert.Equal(UpdateState.Ready, service.State);

        service.IgnoreCurrentVersion();
        // IgnoreCurrentVersion stores the offered version as ignored and returns the service to
        // Idle.
        Assert.Equal(("99.2", UpdateState.Idle), (settings.IgnoredUpdateVersion, service.State));
    }

    [Fact]
    public void UpdatesAreOffWhenTheDatabaseLiesBesideTheProgram()
    {
        var programFolder = Path.Combine(Path.GetTempPath(), "Programm");
        // A database inside the program folder turns updates off, with or without a trailing
        // separator on the folder path. A database in another folder leaves them on.
        Assert.False(UpdateAvailability.IsUpdateEnabled(Path.Combine(programFolder, "Tasks.db"), programFolder + Path.DirectorySeparatorChar));
        Assert.True(UpdateAvailability.IsUpdateEnabled(Path.Combine(Path.GetTempPath(), "Daten", "Tasks.db"), programFolder));
    }
}
