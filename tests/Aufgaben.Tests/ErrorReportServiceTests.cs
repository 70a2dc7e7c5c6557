/*
 * Each test points ErrorReportingUrl in the shared config file at a free loopback port and starts
 * ReportServer there with a report folder and a signing secret. It then sends one exception
 * through ErrorReportService and checks the returned message and the stored reports. The
 * collection named after the config file keeps these tests from running in parallel with other
 * tests in that collection, which read or write the same file. Dispose deletes the config and the
 * report folder.
 */
using System.Net;
using System.Net.Sockets;
using System.Text.Json;
using Aufgaben.Classes;
using Aufgaben.ViewModel;
using ErrorReportServer;
using Xunit;

namespace Aufgaben.Tests;

/// <summary>
/// Error reports sent through ErrorReportService to the report server's stand-in, started by the
/// test on 127.0.0.1, with its address set in aufgaben.config.json beside the program.
/// </summary>
[Collection(UpdateService.ConfigFileName)]
public sealed class ErrorReportServiceTests : IDisposable
{
    private static readonly string ConfigPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, UpdateService.ConfigFileName);
    private readonly TempDir _reports = new();

    public void Dispose()
    {
        File.Delete(ConfigPath);
        _reports.Dispose();
    }

    private async Task<(bool Success, string Message)> Send(string serverSecret, string message)
    {
        // Binding to port 0 lets the system pick a free port; the listener is stopped at once so
        // the report server can take that port.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        File.WriteAllText(ConfigPath, $"{{ \"ErrorReportingUrl\": \"http://127.0.0.1:{port}/\" }}");
        // The using declaration keeps the server running until the awaited send has returned.
        using var server = ReportServer.Start(port, _reports.Path, AppConfig.ErrorReportingAppId, serverSecret);
        return await new ErrorReportService().SendReportAsync(new InvalidOperationException(message), null, "test");
    }

    [Fact]
    public async Task Report_IsStoredByTheServer_WithProfilePathAndEmailMasked()
    {
        // The client's signature is accepted with this secret. The user folder in the path becomes
        // <user> and the e-mail address becomes <email>, while the rest of the text is kept.
        var result = await Send("YOUR_ERROR_REPORTING_HMAC_SECRET", @"C:\Users\erika\Documents\Tasks.db gesperrt, Kontakt erika.muster@example.org");

        Assert.Equal((true, "Fehlerbericht erfolgreich gesendet. Vielen Dank!"), result);
        using var report = JsonDocument.Parse(File.ReadAllText(Assert.Single(Directory.GetFiles(_reports.Path, "*.json"))));
        Assert.Equal(@"C:\Users\<user>\Documents\Tasks.db gesperrt, Kontakt <email>", report.RootElement.GetProperty("exceptionMessage").GetString());
    }

    [Fact]
    public async Task Report_WithWrongSignature_IsRefused()
    {
        // With a different secret the server answers 401, the service returns false with that
        // status in its message, and nothing is stored.
        var result = await Send("another secret", "Fehler");

        Assert.Equal((false, "Fehler beim Senden (HTTP 401). Bitte später erneut versuchen."), result);
        Assert.Empty(Directory.GetFiles(_reports.Path));
    }

    [Fact]
    public async Task Crash_dialog_without_an_exception_opens_and_sends_nothing()
    {
        // With no exception given, CanSend is false and SendReportAsync returns without setting a
        // send result.
        var viewModel = new UnhandledExceptionViewModel(null, "test");

        Assert.False(viewModel.CanSend);
        await viewModel.SendReportAsync();
        Assert.False(viewModel.HasSendResult);
    }
}
