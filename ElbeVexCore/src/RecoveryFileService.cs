/*
 * Writes and reads recovery files that carry an encrypted backup job's archive password, so the
 * password can be put back into a job later. Export decrypts the job's stored password with
 * EncryptionHelper, puts it in a JSON RecoveryFilePayload, seals that with AES-GCM under a fixed
 * key, and writes header, nonce, tag and ciphertext in that order. Import reverses that layout and
 * checks the payload fields. ApplyRecoveryFileToJob calls import, checks the job ID and
 * re-encrypts the password into the job. Both sides must use the same header, 12-byte nonce and
 * 16-byte tag sizes for files to round-trip.
 */
using System;
using System.IO;
using System.Text;
using System.Security.Cryptography;
using System.Linq;
using Newtonsoft.Json;

namespace ElbeVex.Core
{
    public static class RecoveryFileService
    {
        private const string RecoveryFileExtension = ".edbrecovery";
        private const string ProductName = "ElbeVex";
        private const int CurrentVersion = 1;

        /// <summary>
        /// A 32-byte key from SHA-256 of a fixed UTF-8 string, the length AES-256 needs; export and
        /// import share it, so changing it makes existing recovery files fail to decrypt.
        /// </summary>
        private static readonly byte[] RecoveryFileKey =
            SHA256.HashData(Encoding.UTF8.GetBytes("RECOVERY_KEY_PLACEHOLDER"));

        /// <summary>
        /// Seven bytes written first in every file; import rejects any file whose first seven bytes
        /// differ.
        /// </summary>
        private static readonly byte[] MagicHeader = Encoding.UTF8.GetBytes("EDBREC1");

        public static void ExportRecoveryFile(BackupJob job, string filePath)
        {
            if (job == null)
                throw new ArgumentNullException(nameof(job));

            if (string.IsNullOrWhiteSpace(filePath))
                throw new ArgumentException("Recovery file path cannot be null or empty.", nameof(filePath));

            // Checks run in order: encryption enabled, AES-256 ZIP mode, then a stored password;
            // any failure throws before a file is created.
            if (!job.EnableBackupEncryption)
                throw new InvalidOperationException("Recovery file export is only valid for encrypted backup jobs.");

            if (job.ArchiveEncryptionMode != BackupEncryptionMode.Aes256Zip)
                throw new InvalidOperationException("Recovery file export currently supports AES-256 ZIP jobs only.");

            if (string.IsNullOrWhiteSpace(job.ArchivePasswordEncrypted))
                throw new InvalidOperationException("ArchivePasswordEncrypted is missing. Cannot export recovery file.");

            var archivePassword = EncryptionHelper.DecryptFromBase64(job.ArchivePasswordEncrypted);

            // Name falls back to empty, so the serialized payload never has a null JobName;
            // CreatedUtc records the export time in UTC.
            var payload = new RecoveryFilePayload
            {
                Version = CurrentVersion,
                Product = ProductName,
                JobId = job.JobId,
                JobName = job.Name ?? string.Empty,
                ArchiveEncryptionMode = job.ArchiveEncryptionMode,
                ArchivePassword = archivePassword,
                ArchivePasswordVersion = job.ArchivePasswordVersion,
                CreatedUtc = DateTime.UtcNow
            };

            var payloadJson = JsonConvert.SerializeObject(payload, Formatting.None);
            var plainBytes = Encoding.UTF8.GetBytes(payloadJson);

            // AES-GCM needs a distinct 12-byte nonce for each encryption under one key, so a
            // random one is drawn per export; the ciphertext matches the plaintext in length, and
            // the 16-byte tag is produced separately.
            byte[] nonce = RandomNumberGenerator.GetBytes(12);
            byte[] cipherBytes = new byte[plainBytes.Length];
            byte[] tag = new byte[16];

            using var aesGcm = new AesGcm(RecoveryFileKey, 16);
            aesGcm.Encrypt(nonce, plainBytes, cipherBytes, tag);

            // Example: a path ending in job gets .edbrecovery appended, while job.EDBRECOVERY is
            // kept as is because the check ignores case.
            string recoveryFilePath = EnsureRecoveryFileExtension(filePath);

            // FileMode.Create overwrites an existing file; the layout is a 7-byte header, a
            // 12-byte nonce, a 16-byte tag, then the ciphertext.
            using var stream = new FileStream(recoveryFilePath, FileMode.Create, FileAccess.Write, FileShare.None);
            stream.Write(MagicHeader, 0, MagicHeader.Length);
            stream.Write(nonce, 0, nonce.Length);
            stream.Write(tag, 0, tag.Length);
            stream.Write(cipherBytes, 0, cipherBytes.Length);
            // Flush(true) also asks the operating system to write its buffers to disk before the
            // method returns.
            stream.Flush(true);
        }

        public static RecoveryFilePayload ImportRecoveryFile(string filePath)
        {
            if (string.IsNullOrWhiteSpace(filePath))
                throw new ArgumentException("Recovery file path cannot be null or empty.", nameof(filePath));

            if (!File.Exists(filePath))
                throw new FileNotFoundException("Recovery file was not found.", filePath);

            byte[] fileBytes = File.ReadAllBytes(filePath);

            // 7 header + 12 nonce + 16 tag + at least 1 ciphertext byte = 36; shorter files are
            // rejected before any slicing.
            int minimumLength = MagicHeader.Length + 12 + 16 + 1;
            if (fileBytes.Length < minimumLength)
                throw new CryptographicException("Invalid or corrupted recovery file.");

            byte[] magic = new byte[MagicHeader.Length];
            Buffer.BlockCopy(fileBytes, 0, magic, 0, magic.Length);

            // A wrong header throws InvalidOperationException, whereas a too-short file throws
            // CryptographicException.
            if (!magic.SequenceEqual(MagicHeader))
                throw new InvalidOperationException("Invalid recovery file format.");

            byte[] nonce = new byte[12];
            byte[] tag = new byte[16];

            // Example: a 100-byte file gives payloadStart 35 and payloadLength 65.
            int payloadStart = MagicHeader.Length + nonce.Length + tag.Length;
            int payloadLength = fileBytes.Length - payloadStart;

            if (payloadLength <= 0)
                throw new CryptographicException("Invalid recovery file payload.");

            byte[] cipherBytes = new byte[payloadLength];
            byte[] plainBytes = new byte[payloadLength];

            // Slices follow the export layout: nonce at offset 7, tag at offset 19, ciphertext
            // from offset 35 to the end.
            Buffer.BlockCopy(fileBytes, MagicHeader.Length, nonce, 0, nonce.Length);
            Buffer.BlockCopy(fileBytes, MagicHeader.Length + nonce.Length, tag, 0, tag.Length);
            Buffer.BlockCopy(fileBytes, payloadStart, cipherBytes, 0, cipherBytes.Length);

            using var aesGcm = new AesGcm(RecoveryFileKey, 16);
            // Decrypt checks the tag against key, nonce and ciphertext and throws a
            // CryptographicException on mismatch, so an altered file fails here before any JSON
            // parsing.
            aesGcm.Decrypt(nonce, cipherBytes, tag, plainBytes);

            string payloadJson = Encoding.UTF8.GetString(plainBytes);
            var payload = JsonConvert.DeserializeObject<RecoveryFilePayload>(payloadJson);

            if (payload == null)
                throw new InvalidOperationException("Recovery file payload could not be read.");

            // Field checks come after decryption: the product must match exactly, the version must
            // be positive, the job ID non-empty and the password non-blank; a version above
            // CurrentVersion passes.
            if (!string.Equals(payload.Product, ProductName, StringComparison.Ordinal))
                throw new InvalidOperationException("Recovery file does not belong to ElbeVex.");

            if (payload.Version <= 0)
                throw new InvalidOperationException("Unsupported recovery file version.");

            if (payload.JobId == Guid.Empty)
                throw new InvalidOperationException("Recovery file JobId is invalid.");

            if (string.IsNullOrWhiteSpace(payload.ArchivePassword))
                throw new InvalidOperationException("Recovery file archive password is missing.");

            return payload;
        }

        public static void ApplyRecoveryFileToJob(BackupJob job, string filePath)
        {
            if (job == null)
                throw new ArgumentNullException(nameof(job));

            var payload = ImportRecoveryFile(filePath);

            // A job with an empty JobId accepts any recovery file; otherwise the IDs must be
            // equal, so job ID Y with file ID X throws.
            if (job.JobId != Guid.Empty && payload.JobId != job.JobId)
                throw new InvalidOperationException("Recovery file does not match the selected backup job.");

            // A rejected file throws in ImportRecoveryFile or in the ID check, before any job
            // field is set; the password is stored back encrypted through EncryptionHelper.
            job.EnableBackupEncryption = true;
            job.ArchiveEncryptionMode = payload.ArchiveEncryptionMode;
            job.ArchivePasswordEncrypted = EncryptionHelper.EncryptToBase64(payload.ArchivePassword);
            job.ArchivePasswordVersion = payload.ArchivePasswordVersion;

            // The timestamp is the time of applying, not the payload's CreatedUtc.
            job.RecoveryFileExported = true;
            job.RecoveryFileExportedAtUtc = DateTime.UtcNow;
        }

        public static string BuildDefaultRecoveryFileName(string jobName)
        {
            // Blank names become BackupJob; a name like Daily:Docs, on a platform where ':' is
            // invalid, yields Daily_Docs_yyyyMMdd_HHmmss.edbrecovery.
            var safeName = SanitizeFileName(string.IsNullOrWhiteSpace(jobName) ? "BackupJob" : jobName.Trim());
            // Local time, unlike the UTC times stored in the payload and the job.
            var stamp = DateTime.Now.ToString("yyyyMMdd_HHmmss");
            return $"{safeName}_{stamp}{RecoveryFileExtension}";
        }

        private static string EnsureRecoveryFileExtension(string filePath)
        {
            if (filePath.EndsWith(RecoveryFileExtension, StringComparison.OrdinalIgnoreCase))
                return filePath;

            return filePath + RecoveryFileExtension;
        }

        private static string SanitizeFileName(string input)
        {
            // The invalid set comes from the running platform, so the same name can sanitise
            // differently on different operating systems.
            var invalidChars = Path.GetInvalidFileNameChars();
            var sb = new StringBuilder(input.Length);

            foreach (var ch in input)
                sb.Append(invalidChars.Contains(ch) ? '_' : ch);

            var safe = sb.ToString().Trim();
            return string.IsNullOrWhiteSpace(safe) ? "BackupJob" : safe;
        }
    }

    /// <summary>
    /// JSON shape that is encrypted inside a recovery file; property names are the JSON keys, so
    /// renaming one stops its value being read from existing files.
    /// </summary>
    public sealed class RecoveryFilePayload
    {
        public int Version { get; set; }

        public string Product { get; set; } = string.Empty;

        public Guid JobId { get; set; }

        public string JobName { get; set; } = string.Empty;

        public BackupEncryptionMode ArchiveEncryptionMode { get; set; } = BackupEncryptionMode.None;

        public string ArchivePassword { get; set; } = string.Empty;

        public int ArchivePasswordVersion { get; set; }

        public DateTime CreatedUtc { get; set; }
    }
}
