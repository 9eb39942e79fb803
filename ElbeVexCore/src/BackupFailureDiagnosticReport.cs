/*
 * Plain settable record describing one failed backup run. It holds when the failure was reported
 * and the job started, the machine and licence details, client contact details, a summary of the
 * job's settings, and the failure category, message, technical error and a log excerpt. It has no
 * behaviour, and every member except the two timestamps and RetentionDays is a nullable string.
 */
using System;

namespace ElbeVex.Core
{
    public sealed class BackupFailureDiagnosticReport
    {
        public DateTime ReportedAt { get; set; }

        public DateTime JobStartedAt { get; set; }

        public string? AppVersion { get; set; }

        public string? MachineName { get; set; }

        public string? ServiceAccount { get; set; }

        public string? LicenseType { get; set; }

        public string? LicenseStatus { get; set; }

        public string? LicenseValidTill { get; set; }

        public string? LicenseKeyMasked { get; set; }

        public string? ClientName { get; set; }

        public string? ClientEmail { get; set; }

        public string? ClientPhone { get; set; }

        public string? ClientLocation { get; set; }

        public string? JobId { get; set; }

        public string? JobName { get; set; }

        public string? Provider { get; set; }

        public string? DestinationSummary { get; set; }

        public string? SourceSummary { get; set; }

        public string? CompressionMode { get; set; }

        public string? EncryptionMode { get; set; }

        public int RetentionDays { get; set; }

        /// <summary>
        /// Holds the category as text rather than as a BackupFailureCategory value.
        /// </summary>
        public string? FailureCategory { get; set; }

        public string? FailureMessage { get; set; }

        public string? TechnicalError { get; set; }

        public string? LogExcerpt { get; set; }
    }
}
