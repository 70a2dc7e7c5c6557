using System.Text.RegularExpressions;

namespace Aufgaben.Classes;

/// <summary>
/// Bereinigt Texte vor der Übertragung: entfernt Benutzernamen aus Pfaden,
/// E-Mail-Adressen und maskiert anklingende Geheimnisse wie Tokens, Passwörter oder API-Keys.
/// </summary>
public static partial class ErrorReportSanitizer
{
    /// <summary>
    /// Upper bound for exception texts; the truncation note is appended after cutting, so the
    /// result can be slightly longer.
    /// </summary>
    private const int DefaultMaxLength = 8_000;
    private const int UserCommentMaxLength = 1_000;

    // Windows-Benutzerordner: C:\Users\Benutzername\ → C:\Users\<user>\
    [GeneratedRegex(@"(?i)C:\\Users\\[^\\]+\\")]
    private static partial Regex UserPathRegex();

    // E-Mail-Adressen → <email>
    [GeneratedRegex(@"[a-zA-Z0-9._%+\-]+@[a-zA-Z0-9.\-]+\.[a-zA-Z]{2,}")]
    private static partial Regex EmailRegex();

    // Muster, die auf Geheimnisse hindeuten: z.B. "token=...", "password: ...", "apikey: ...", "secret=...", "auth=...", "bearer=..."
    [GeneratedRegex(@"(?i)(token|apikey|api_key|password|passwd|secret|credential|auth|bearer)\s*[=:]\s*[^\s&""'<>\r\n]{1,200}")]
    private static partial Regex SecretRegex();

    /// <summary>
    /// Bereinigt einen Exception-bezogenen Text (Meldung, Stack-Trace).
    /// Ersetzt Benutzernamen, E-Mail-Adressen und maskiert Geheimnisse.
    /// </summary>
    public static string SanitizeAll(string? text, int maxLength = DefaultMaxLength)
    {
        if (string.IsNullOrEmpty(text))
            return string.Empty;

        // Order matters: paths are replaced first so a user name inside a path is removed before
        // the other patterns run.
        text = UserPathRegex().Replace(text, @"C:\Users\<user>\");
        text = EmailRegex().Replace(text, "<email>");
        // The value is cut at the first space, quote, ampersand or angle bracket and at most 200
        // characters, so only one token is masked.
        text = SecretRegex().Replace(text, m =>
        {
            // Schlüsselwort behalten, Wert maskieren: "token=<masked>"
            var sep = m.Value.IndexOfAny(['=', ':']);
            // Keeps the key and separator, e.g. "password: abc" becomes "password:<masked>",
            // dropping the spaces after the separator.
            return sep >= 0 ? m.Value[..(sep + 1)] + "<masked>" : "<masked>";
        });

        if (text.Length > maxLength)
            text = text[..maxLength] + "\n[… abgeschnitten]";

        return text;
    }

    /// <summary>
    /// Bereinigt den Kommentar des Benutzers (kürzerer Grenzwert).
    /// </summary>
    public static string SanitizeUserComment(string? text)
        => SanitizeAll(text, UserCommentMaxLength);
}
