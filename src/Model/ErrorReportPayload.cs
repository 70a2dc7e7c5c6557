/*
 * Carries one error report as a System.Text.Json data object. Each property is written under the
 * fixed camelCase name given by its JsonPropertyName attribute, so renaming a C# property leaves
 * the JSON unchanged, while editing an attribute string changes it.
 */
using System;
using System.Text.Json.Serialization;

namespace Aufgaben.Model
{
    public sealed class ErrorReportPayload
    {
        [JsonPropertyName("appName")]
        public string AppName { get; set; } = "";

        [JsonPropertyName("appVersion")]
        public string AppVersion { get; set; } = "";

        [JsonPropertyName("osName")]
        public string OsName { get; set; } = "";

        [JsonPropertyName("osBuild")]
        public string OsBuild { get; set; } = "";

        [JsonPropertyName("runtimeVersion")]
        public string RuntimeVersion { get; set; } = "";

        [JsonPropertyName("exceptionType")]
        public string ExceptionType { get; set; } = "";

        [JsonPropertyName("exceptionMessage")]
        public string ExceptionMessage { get; set; } = "";

        [JsonPropertyName("stackTrace")]
        public string StackTrace { get; set; } = "";

        /// <summary>
        /// The inner-exception fields are nullable and start as null, while the outer exception
        /// fields default to empty strings.
        /// </summary>
        [JsonPropertyName("innerExceptionType")]
        public string? InnerExceptionType { get; set; }

        [JsonPropertyName("innerExceptionMessage")]
        public string? InnerExceptionMessage { get; set; }

        [JsonPropertyName("innerExceptionStackTrace")]
        public string? InnerExceptionStackTrace { get; set; }

        [JsonPropertyName("userComment")]
        public string? UserComment { get; set; }

        /// <summary>
        /// No default is set, so an unassigned value serializes as DateTime.MinValue; nothing here
        /// converts the value to UTC.
        /// </summary>
        [JsonPropertyName("errorTimestampUtc")]
        public DateTime ErrorTimestampUtc { get; set; }

        [JsonPropertyName("installationId")]
        public string InstallationId { get; set; } = "";

        /// <summary>
        /// Nullable, yet it starts as an empty string, so it stays non-null until a caller assigns
        /// null.
        /// </summary>
        [JsonPropertyName("reportId")]
        public string? ReportId { get; set; } = "";
    }
}
