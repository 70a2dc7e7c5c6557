namespace Aufgaben.Classes
{
    /// <summary>
    /// Const values are copied into the assemblies that use them at build time, so changing one
    /// requires rebuilding those assemblies.
    /// </summary>
    public static class AppConfig
    {
        // Shared HMAC key for the hash on the error-report endpoint.
        internal const string ErrorReportingHmacSecret = "YOUR_ERROR_REPORTING_HMAC_SECRET";

        // URL of the release version update manifest
        public const string UpdateUrlRelease = "https://calravex.example/downloads/aufgaben/release/update.json";

        // URL of the beta version update manifest
        public const string UpdateUrlBeta = "https://calravex.example/downloads/aufgaben/beta/update.json";

        // Flag for beta builds
        public const bool IsBeta = false;

        // URL to which error reports are sent (like crash or unhandled exception).
        public const string ErrorReportingUrl = "https://errorreporting.calravex.example/aufgaben/";

        // App ID at the error reporting service
        public const string ErrorReportingAppId = "YOUR_ERROR_REPORTING_APP_ID";

        /// <summary>
        /// Resolves to the release manifest URL.
        /// </summary>
        public static string ActiveUpdateUrl => UpdateUrlRelease;

        public static bool HasUpdateUrl => !string.IsNullOrWhiteSpace(ActiveUpdateUrl);
    }
}
