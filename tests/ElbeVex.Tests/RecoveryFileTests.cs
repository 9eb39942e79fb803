/*
 * Tests how RecoveryFileService handles encrypted jobs. A job's archive password, stored encrypted
 * with EncryptionHelper, is exported to a recovery file in a temporary folder and applied back to
 * a job with the same id that has lost it. The theory checks refusal: applying the file to a job
 * with another JobId, or applying a file with one bit flipped, must throw and leave the target's
 * password null.
 */
using System.Security.Cryptography;
using ElbeVex.Core;
using Xunit;

namespace ElbeVex.Tests
{
    public class RecoveryFileTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "elbevex-recovery-" + Guid.NewGuid().ToString("N"));

        public RecoveryFileTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        /// <summary>
        /// Builds a job as it looks with encryption on. The password is kept only in its encrypted
        /// Base64 form.
        /// </summary>
        private static BackupJob EncryptedJob(string password) => new()
        {
            JobId = Guid.NewGuid(),
            Name = "Docs",
            EnableBackupEncryption = true,
            ArchiveEncryptionMode = BackupEncryptionMode.Aes256Zip,
            ArchivePasswordEncrypted = EncryptionHelper.EncryptToBase64(password),
            ArchivePasswordVersion = 1
        };

        private string Export(BackupJob job)
        {
            var path = Path.Combine(_dir, RecoveryFileService.BuildDefaultRecoveryFileName(job.Name));
            RecoveryFileService.ExportRecoveryFile(job, path);
            return path;
        }

        [Fact]
        public void ExportThenImportRestoresTheArchivePassword()
        {
            var password = EncryptionHelper.GenerateSecureArchivePassword(32);
            var job = EncryptedJob(password);
            var file = Export(job);

            // The job as it is after its password was lost: same id, no password.
            var restored = new BackupJob { JobId = job.JobId, Name = job.Name };
            // The target shares only JobId and Name with the exported job, so every encryption
            // field it ends with must come from the file.
            RecoveryFileService.ApplyRecoveryFileToJob(restored, file);

            Assert.Equal(password, EncryptionHelper.DecryptFromBase64(restored.ArchivePasswordEncrypted!));
            Assert.Equal(BackupEncryptionMode.Aes256Zip, restored.ArchiveEncryptionMode);
            Assert.True(restored.EnableBackupEncryption && restored.RecoveryFileExported);
        }

        [Theory]
        [InlineData("other job", typeof(InvalidOperationException))]
        [InlineData("tampered", typeof(CryptographicException))]
        public void AForeignOrTamperedFileIsRefused(string kind, Type expected)
        {
            var job = EncryptedJob("secret-password-123");
            var file = Export(job);
            var target = new BackupJob { JobId = job.JobId, Name = job.Name };

            if (kind == "other job")
            {
                target.JobId = Guid.NewGuid();
            }
            else
            {
                var bytes = File.ReadAllBytes(file);
                // Flips the lowest bit of the last byte, which changes the content but not the
                // length. The expected CryptographicException shows that the file's integrity is
                // checked.
                bytes[^1] ^= 0x01;
                File.WriteAllBytes(file, bytes);
            }

            var ex = Assert.ThrowsAny<Exception>(() => RecoveryFileService.ApplyRecoveryFileToJob(target, file));
            Assert.IsAssignableFrom(expected, ex);
            // Whichever check fails, nothing may be written to the target before the exception.
            Assert.Null(target.ArchivePasswordEncrypted);
        }
    }
}
