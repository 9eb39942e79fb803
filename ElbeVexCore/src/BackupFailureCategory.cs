/*
 * Labels the causes of a failed backup run with eighteen explicitly numbered values from 0 to 17;
 * Unknown is 0, so a default or uninitialised field of this type reads as Unknown.
 */
namespace ElbeVex.Core
{
    public enum BackupFailureCategory
    {
        Unknown = 0,
        Cancelled = 1,
        LicenseExpired = 2,
        AuthenticationRequired = 3,
        CloudStorageFull = 4,
        DestinationStorageFull = 5,
        PermissionDenied = 6,
        NetworkUnavailable = 7,
        DestinationUnavailable = 8,
        SourceMissing = 9,
        SourceAccessDenied = 10,
        NasCredentialsInvalid = 11,
        NasCredentialConflict = 12,
        RateLimited = 13,
        EncryptionConfiguration = 14,
        CompressionFailed = 15,
        PathTooLong = 16,
        RetentionIssue = 17
    }
}
