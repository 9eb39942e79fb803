using System;
using System.Net;
using System.Net.Mail;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace ElbeVex.Core
{
    /// <summary>
    /// Sends the activation confirmation and the backup failure diagnostics by SMTP.
    /// Settings (environment): ELBEVEX_SMTP_HOST, ELBEVEX_SMTP_PORT, ELBEVEX_SMTP_FROM, ELBEVEX_SMTP_TO (support mailbox),
    /// and optionally ELBEVEX_SMTP_USER / ELBEVEX_SMTP_PASSWORD (when set, the connection uses STARTTLS and logs in).
    /// </summary>
    public static class EmailProvider
    {
        private const string DefaultHost = "smtp.office365.com";
        private const int DefaultPort = 587;
        private const string DefaultFrom = "noreply@elbevex.example";
        private const string DefaultSupportRecipient = "support@elbevex.example";

        private static readonly TimeSpan SendTimeout = TimeSpan.FromSeconds(30);

        public static async Task SendActivationEmailAsync(string toEmail, string name, string licenseKey, string expiry)
        {
            if (string.IsNullOrWhiteSpace(toEmail))
                throw new ArgumentException("Recipient email address is required.", nameof(toEmail));

            var body = new StringBuilder();
            body.AppendLine($"Hello {(string.IsNullOrWhiteSpace(name) ? "there" : name.Trim())},");
            body.AppendLine();
            body.AppendLine("Your ElbeVex license has been activated on this computer.");
            body.AppendLine();
            body.AppendLine($"License key: {licenseKey}");
            body.AppendLine($"Valid till:  {(string.IsNullOrWhiteSpace(expiry) ? "Not Available" : expiry)}");
            body.AppendLine();
            body.AppendLine("Keep this email for your records.");
            body.AppendLine();
            body.AppendLine("ElbeVex");

            await SendAsync(toEmail.Trim(), "Your ElbeVex license is activated", body.ToString());
        }

        public static async Task SendBackupFailureDiagnosticEmailAsync(BackupFailureDiagnosticReport report)
        {
            if (report == null)
                throw new ArgumentNullException(nameof(report));

            var body = new StringBuilder();
            body.AppendLine("A backup run failed. Diagnostic report:");
            body.AppendLine();
            AppendField(body, "Reported at", report.ReportedAt.ToString("yyyy-MM-dd HH:mm:ss"));
            AppendField(body, "Job started at", report.JobStartedAt.ToString("yyyy-MM-dd HH:mm:ss"));
            AppendField(body, "App version", report.AppVersion);
            AppendField(body, "Machine", report.MachineName);
            AppendField(body, "Service account", report.ServiceAccount);
            body.AppendLine();
            AppendField(body, "License type", report.LicenseType);
            AppendField(body, "License status", report.LicenseStatus);
            AppendField(body, "License valid till", report.LicenseValidTill);
            AppendField(body, "License key", report.LicenseKeyMasked);
            AppendField(body, "Client name", report.ClientName);
            AppendField(body, "Client email", report.ClientEmail);
            AppendField(body, "Client phone", report.ClientPhone);
            AppendField(body, "Client location", report.ClientLocation);
            body.AppendLine();
            AppendField(body, "Job id", report.JobId);
            AppendField(body, "Job name", report.JobName);
            AppendField(body, "Provider", report.Provider);
            AppendField(body, "Destination", report.DestinationSummary);
            AppendField(body, "Sources", report.SourceSummary);
            AppendField(body, "Compression", report.CompressionMode);
            AppendField(body, "Encryption", report.EncryptionMode);
            AppendField(body, "Retention days", report.RetentionDays.ToString());
            body.AppendLine();
            AppendField(body, "Failure category", report.FailureCategory);
            AppendField(body, "Failure message", report.FailureMessage);
            AppendField(body, "Technical error", report.TechnicalError);

            if (!string.IsNullOrWhiteSpace(report.LogExcerpt))
            {
                body.AppendLine();
                body.AppendLine("Log excerpt:");
                body.AppendLine(report.LogExcerpt);
            }

            string subject = $"ElbeVex backup failure: {report.JobName} on {report.MachineName} ({report.FailureCategory})";
            await SendAsync(GetSetting("ELBEVEX_SMTP_TO", DefaultSupportRecipient), subject, body.ToString());
        }

        private static void AppendField(StringBuilder body, string label, string? value)
        {
            body.AppendLine($"{label}: {(string.IsNullOrWhiteSpace(value) ? "Not available" : value.Trim())}");
        }

        private static async Task SendAsync(string recipient, string subject, string body)
        {
            string host = GetSetting("ELBEVEX_SMTP_HOST", DefaultHost);
            int port = int.TryParse(Environment.GetEnvironmentVariable("ELBEVEX_SMTP_PORT"), out var configuredPort) && configuredPort > 0
                ? configuredPort
                : DefaultPort;
            string user = GetSetting("ELBEVEX_SMTP_USER", string.Empty);

            using var message = new MailMessage(GetSetting("ELBEVEX_SMTP_FROM", DefaultFrom), recipient, subject, body)
            {
                BodyEncoding = Encoding.UTF8,
                SubjectEncoding = Encoding.UTF8
            };

            using var client = new SmtpClient(host, port)
            {
                DeliveryMethod = SmtpDeliveryMethod.Network,
                Timeout = (int)SendTimeout.TotalMilliseconds
            };

            if (user.Length > 0)
            {
                client.EnableSsl = true;
                client.Credentials = new NetworkCredential(user, GetSetting("ELBEVEX_SMTP_PASSWORD", string.Empty));
            }

            // Callers await the send inside a backup run, so it may not block indefinitely.
            using var timeout = new CancellationTokenSource(SendTimeout);
            await client.SendMailAsync(message, timeout.Token);
        }

        private static string GetSetting(string name, string defaultValue)
        {
            string? value = Environment.GetEnvironmentVariable(name);
            return string.IsNullOrWhiteSpace(value) ? defaultValue : value.Trim();
        }
    }
}
