/*
 * Enumerates archive encryption modes; RecoveryFileService exports recovery files only for jobs
 * set to Aes256Zip.
 */
namespace ElbeVex.Core
{
    public enum BackupEncryptionMode
    {
        None = 0,
        Aes256Zip = 1
    }
}
