using Aufgaben.Model;
using Microsoft.Win32;
using System;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Reflection;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;

namespace Aufgaben.Classes;

/// <summary>
/// Sendet Fehlerberichte an einen konfigurierten Endpunkt als JSON-POST.
/// </summary>
public sealed class ErrorReportService
{
    /// <summary>
    /// Shared static client so repeated reports reuse connections; the 10 second timeout surfaces
    /// as TaskCanceledException below.
    /// </summary>
    private static readonly HttpClient _httpClient = new() { Timeout = TimeSpan.FromSeconds(10) };
    private static readonly JsonSerializerOptions _jsonOptions = new() { WriteIndented = false };

    private const string ReportEndpointUrl = AppConfig.ErrorReportingUrl;
    private const string AppId = AppConfig.ErrorReportingAppId;

    // Geheimer Schlüssel - muss mit dem Wert auf dem Server übereinstimmen
    private const string AppSecret = AppConfig.ErrorReportingHmacSecret;
    private const int MaxPayloadBytes = 65_536; // 64 KB

    /// <summary>
    /// Bereinigt alle personenbezogenen Daten und sendet den Bericht.
    /// Gibt einen Erfolgsstatus und eine Benutzernachricht zurück.
    /// </summary>
    public async Task<(bool Success, string Message)> SendReportAsync(
        Exception exception,
        string? userComment,
        string installationId)
    {
        try
        {
            // "ErrorReportingUrl" in aufgaben.config.json beside the program where that file names
            // it, else the URL constant; read inside try, so a broken file also ends in a message.
            var endpoint = UpdateService.ReadConfig("ErrorReportingUrl", ReportEndpointUrl, ReportEndpointUrl);

            // Allows reporting to be turned off by an empty URL (in the file or the constant).
            if (string.IsNullOrWhiteSpace(endpoint))
                return (false, "Kein Berichts-Endpunkt konfiguriert.");

            var payload = BuildPayload(exception, userComment, installationId);
            var json = JsonSerializer.Serialize(payload, _jsonOptions);

            // Größe prüfen - Stack-Trace ggf. kürzen
            if (Encoding.UTF8.GetByteCount(json) > MaxPayloadBytes)
            {
                // The size limit is checked once; after shortening, the payload is sent even if it
                // still exceeds 64 KB.
                payload.StackTrace = payload.StackTrace.Length > 2_000
                    ? payload.StackTrace[..2_000] + "\n[… abgeschnitten]"
                    : payload.StackTrace;
                payload.InnerExceptionStackTrace = null;
                payload.UserComment = null;
                json = JsonSerializer.Serialize(payload, _jsonOptions);
            }

            // Signed after the final serialization, because the signature covers the exact body
            // bytes that are sent.
            var (ts, nonce, sig) = BuildSignatureHeaders(json);

            using var request = new HttpRequestMessage(HttpMethod.Post, endpoint);
            request.Content = new StringContent(json, Encoding.UTF8, "application/json");
            request.Headers.TryAddWithoutValidation("X-App-Id", AppId);
            request.Headers.TryAddWithoutValidation("X-Timestamp", ts);
            request.Headers.TryAddWithoutValidation("X-Nonce", nonce);
            request.Headers.TryAddWithoutValidation("X-Signature", sig);

            // ConfigureAwait(false) means the result is not returned on the UI thread.
            var response = await _httpClient.SendAsync(request).ConfigureAwait(false);

            return response.IsSuccessStatusCode
                ? (true, "Fehlerbericht erfolgreich gesendet. Vielen Dank!")
                : (false, $"Fehler beim Senden (HTTP {(int)response.StatusCode}). Bitte später erneut versuchen.");
        }
        catch (TaskCanceledException)
        {
            return (false, "Zeitüberschreitung. Bitte prüfen Sie Ihre Internetverbindung.");
        }
        catch (HttpRequestException ex)
        {
            return (false, "Netzwerkfehler: " + ex.Message);
        }
        catch (Exception ex)
        {
            // Every failure is turned into a message; this method never throws to the caller.
            return (false, "Unerwarteter Fehler beim Senden: " + ex.Message);
        }
    }

    private static ErrorReportPayload BuildPayload(
        Exception exception,
        string? userComment,
        string installationId)
    {
        // Falls back to "unbekannt" when the assembly carries no version.
        var version = Assembly.GetExecutingAssembly()
                              .GetName().Version?.ToString(fieldCount: 4) ?? "unbekannt";

        return new ErrorReportPayload
        {
            AppName = "Aufgaben",
            AppVersion = version,
            ErrorTimestampUtc = DateTime.UtcNow,

            // Betriebssystem ohne Benutzernamen (nur Produktname + Build)
            OsName = GetWindowsProductName(),
            OsBuild = GetWindowsBuildString(),
            RuntimeVersion = RuntimeInformation.FrameworkDescription,

            ExceptionType = exception.GetType().FullName ?? exception.GetType().Name,
            ExceptionMessage = ErrorReportSanitizer.SanitizeAll(exception.Message),
            StackTrace = ErrorReportSanitizer.SanitizeAll(exception.StackTrace),
            InnerExceptionType = exception.InnerException?.GetType().FullName,
            InnerExceptionMessage = exception.InnerException is null
                                        ? null
                                        : ErrorReportSanitizer.SanitizeAll(exception.InnerException.Message),
            InnerExceptionStackTrace = exception.InnerException?.StackTrace is null
                                        ? null
                                        : ErrorReportSanitizer.SanitizeAll(exception.InnerException.StackTrace),

            UserComment = string.IsNullOrWhiteSpace(userComment)
                            ? null
                            : ErrorReportSanitizer.SanitizeUserComment(userComment.Trim()),
            InstallationId = installationId,
            ReportId = Guid.NewGuid().ToString("N")
        };
    }

    // HMAC-Signatur: SHA256("timestamp.nonce.bodyHash") mit App-Secret
    private static (string Timestamp, string Nonce, string Signature) BuildSignatureHeaders(
        string body)
    {
        // Timestamp and nonce let the server reject old or repeated requests; both go out as
        // headers next to the signature.
        var ts = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString();
        var nonce = Guid.NewGuid().ToString("N");

        using var sha = System.Security.Cryptography.SHA256.Create();
        var bodyHash = Convert.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(body)))
                         .ToLowerInvariant();

        // Signed string has the form "1700000000.<32 hex nonce>.<64 hex body hash>", all lowercase
        // hex.
        var payload = $"{ts}.{nonce}.{bodyHash}";

        using var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(AppSecret));
        var sig = Convert.ToHexString(hmac.ComputeHash(Encoding.UTF8.GetBytes(payload)))
                      .ToLowerInvariant();

        return (ts, nonce, sig);
    }

    // Liest den Windows-Produktnamen aus der Registry ("Windows 11 Pro" o.ä.).
    // Unbekannte Build-Nummern zeigt die Registry als "Windows 10" an, was nicht zutrifft.
    // Mit diesem Check wird "Windows 10" ab Build 22000 auf "Windows 11" korrigiert.
    private static string GetWindowsProductName()
    {
        try
        {
            using var key = Registry.LocalMachine.OpenSubKey(
                @"SOFTWARE\Microsoft\Windows NT\CurrentVersion");

            string productName = key?.GetValue("ProductName") as string
                                 ?? RuntimeInformation.OSDescription;

            // "Windows 10 Pro" → "Windows 11 Pro" falls der Registry-Eintrag Windows 10 
            // lautet, aber der Build Windows 11 zeigt
            if (productName.Contains("Windows 10", StringComparison.OrdinalIgnoreCase))
            {
                var buildStr = key?.GetValue("CurrentBuildNumber") as string;
                // A missing or non-numeric build number leaves the name unchanged.
                if (int.TryParse(buildStr, out int build) && build >= 22000)
                    productName = productName.Replace("Windows 10", "Windows 11",
                        StringComparison.OrdinalIgnoreCase);
            }

            return productName;
        }
        catch
        {
            return RuntimeInformation.OSDescription;
        }
    }

    // Gibt die Version mit UBR zurück, z. B. "Version 25H2 (Build 26200.7623)".
    // DisplayVersion fehlt auf älteren Systemen - Fallback auf reine Build-Nummer.
    private static string GetWindowsBuildString()
    {
        try
        {
            using var key = Registry.LocalMachine.OpenSubKey(
                @"SOFTWARE\Microsoft\Windows NT\CurrentVersion");

            if (key is null)
                return Environment.OSVersion.Version.ToString();

            string version = key.GetValue("DisplayVersion") as string ?? "";
            string build = key.GetValue("CurrentBuildNumber") as string ?? "";
            // UBR is stored as a DWORD, so only an int value is appended, e.g. build "26200" and
            // UBR 7623 give "26200.7623".
            string? ubr = key.GetValue("UBR") is int u ? $"{build}.{u}" : build;

            return string.IsNullOrEmpty(version) ? ubr : $"{version} (Build {ubr})";
        }
        catch
        {
            return Environment.OSVersion.Version.ToString();
        }
    }
}
