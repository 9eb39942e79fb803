using ElbeVex.Core;
using ElbeVex.Stubs;
using Xunit;

namespace ElbeVex.Tests
{
    [Collection("ServiceHost")]
    public class EmailProviderTests
    {
        [Fact]
        public async Task BackupFailureDiagnosticMailReachesTheSupportMailbox()
        {
            var folder = Path.Combine(Path.GetTempPath(), "elbevex-smtp-" + Guid.NewGuid().ToString("N"));
            using var sink = SmtpSink.Start(0, folder);
            var saved = new[] { "ELBEVEX_SMTP_HOST", "ELBEVEX_SMTP_PORT", "ELBEVEX_SMTP_TO" }.ToDictionary(n => n, Environment.GetEnvironmentVariable);
            Environment.SetEnvironmentVariable("ELBEVEX_SMTP_HOST", "127.0.0.1");
            Environment.SetEnvironmentVariable("ELBEVEX_SMTP_PORT", sink.Port.ToString());
            Environment.SetEnvironmentVariable("ELBEVEX_SMTP_TO", "support@test.invalid");
            try
            {
                await EmailProvider.SendBackupFailureDiagnosticEmailAsync(new BackupFailureDiagnosticReport
                {
                    JobName = "Nightly Docs",
                    MachineName = "HOST1",
                    FailureCategory = nameof(BackupFailureCategory.DestinationStorageFull),
                    TechnicalError = "IOException: There is not enough space on the disk."
                });

                var mail = File.ReadAllText(Assert.Single(Directory.GetFiles(folder, "*.eml")));
                Assert.Contains("X-Envelope-To: support@test.invalid", mail);
                Assert.Contains("Nightly Docs", mail);
                Assert.Contains("DestinationStorageFull", mail);
            }
            finally
            {
                foreach (var (name, value) in saved)
                    Environment.SetEnvironmentVariable(name, value);
                Directory.Delete(folder, true);
            }
        }
    }
}
