/*
 * Checks that BackupFailureClassifier sorts failures into BackupFailureCategory values in two
 * ways: from exceptions the engine throws for a local network destination, and from plain message
 * text as the App receives it. The theory pairs each exception with the category it must get. The
 * fact goes through every enum member, classifies a sample message from MessageFor, then
 * classifies the resulting UserMessage again with text appended. Together they require that each
 * category's user message reads back as that same category, so the Service and the App agree.
 */
using System.Net.Sockets;
using ElbeVex.Core;
using Xunit;

namespace ElbeVex.Tests
{
    public class BackupFailureClassifierTests
    {
        /// <summary>
        /// Passed to Classify as the destination. The two UnauthorizedAccessException rows differ
        /// only in whether the denied path lies under it, and they expect SourceAccessDenied for a
        /// path outside it and PermissionDenied for a path under it.
        /// </summary>
        private const string Destination = "/mnt/backup";

        /// <summary>
        /// Each row pairs an exception with the category Classify must return. Several rows share
        /// an exception type but expect different categories, so the type alone cannot decide the
        /// result: the IOException naming staging expects SourceMissing, while the one about space
        /// expects DestinationStorageFull. The HttpRequestException row gets its category through
        /// an inner SocketException.
        /// </summary>
        public static TheoryData<Exception, BackupFailureCategory> EngineExceptions => new()
        {
            { new UnauthorizedAccessException("Access to the path '/home/u/docs/a.txt' is denied."), BackupFailureCategory.SourceAccessDenied },
            { new UnauthorizedAccessException("Access to the path '/mnt/backup/run1' is denied."), BackupFailureCategory.PermissionDenied },
            { new IOException("No space left on device : '/mnt/backup/run1/a.zip'", 28), BackupFailureCategory.DestinationStorageFull },
            { new PathTooLongException(), BackupFailureCategory.PathTooLong },
            { new IOException("Backup staging could not copy 1 source item(s). The backup was stopped to avoid creating an incomplete archive."), BackupFailureCategory.SourceMissing },
            { new DirectoryNotFoundException("Could not find a part of the path '/mnt/backup/run1'."), BackupFailureCategory.DestinationUnavailable },
            { new HttpRequestException("No such host is known.", new SocketException((int)SocketError.HostNotFound)), BackupFailureCategory.NetworkUnavailable },
            { new InvalidOperationException("No Google token is stored for account 'a@x.test'. Please sign in to Google Drive again."), BackupFailureCategory.AuthenticationRequired },
            { new OperationCanceledException(), BackupFailureCategory.Cancelled },
        };

        [Theory]
        [MemberData(nameof(EngineExceptions))]
        public void EngineExceptionsAreSortedIntoTheirCategories(Exception exception, BackupFailureCategory expected)
        {
            // Every row uses ProviderType.LocalNetwork and the same destination, so only the
            // exception varies from case to case.
            Assert.Equal(expected, BackupFailureClassifier.Classify(exception, ProviderType.LocalNetwork, Destination).Category);
        }

        [Fact]
        public void TheAppReadsBackTheCategoryOfEveryUserMessageTheServiceReports()
        {
            // The App classifies the Service's message text again (NotificationHelper, provider Nothing).
            foreach (BackupFailureCategory category in Enum.GetValues<BackupFailureCategory>())
            {
                // First pass on the raw sample text. Its UserMessage stands for what the Service
                // would report for this category.
                var info = BackupFailureClassifier.ClassifyMessage(MessageFor(category));
                // A suffix is appended, as the Service adds it to its report. Matching must
                // therefore still succeed when the user message is followed by more text.
                var serviceText = info.UserMessage + " Backup could not start.";

                Assert.Equal(category, info.Category);
                // This overload gets no provider and no destination, so the category must come
                // from the text alone.
                Assert.Equal(category, BackupFailureClassifier.ClassifyMessage(serviceText, null, null).Category);
            }
        }

        /// <summary>
        /// One sample message per category. The discard arm throws, so adding an enum member
        /// without a sample makes the fact above fail instead of skipping the new member. Unknown's
        /// sample must itself classify as Unknown.
        /// </summary>
        private static string MessageFor(BackupFailureCategory category) => category switch
        {
            BackupFailureCategory.Unknown => "Something odd happened.",
            BackupFailureCategory.Cancelled => "The operation was canceled.",
            BackupFailureCategory.LicenseExpired => "License Expired",
            BackupFailureCategory.AuthenticationRequired => "invalid_grant: Token has been expired or revoked.",
            BackupFailureCategory.CloudStorageFull => "The user's Drive storage quota has been exceeded. [storageQuotaExceeded]",
            BackupFailureCategory.DestinationStorageFull => "There is not enough space on the disk.",
            BackupFailureCategory.PermissionDenied => "Access to the destination was denied.",
            BackupFailureCategory.NetworkUnavailable => "A connection attempt failed because the connected party did not properly respond.",
            BackupFailureCategory.DestinationUnavailable => "Local destination folder path is not configured.",
            BackupFailureCategory.SourceMissing => "Could not find file '/home/u/docs/a.txt'.",
            BackupFailureCategory.SourceAccessDenied => "Access to a source file was denied.",
            BackupFailureCategory.NasCredentialsInvalid => "NAS destination credentials are incomplete. Username is required when 'Use NAS Credentials' is enabled.",
            BackupFailureCategory.NasCredentialConflict => "Windows already has an active network session to '\\\\nas\\share' using different credentials.",
            BackupFailureCategory.RateLimited => "User Rate Limit Exceeded. Rate of requests for user exceed configured project quota.",
            BackupFailureCategory.EncryptionConfiguration => "Encrypted backup could not start because the archive password was not provided by the application.",
            BackupFailureCategory.CompressionFailed => "Zip entry could not be written.",
            BackupFailureCategory.PathTooLong => "The specified path, file name, or both are too long.",
            BackupFailureCategory.RetentionIssue => "Retention cleanup failed for 2 items.",
            _ => throw new ArgumentOutOfRangeException(nameof(category))
        };
    }
}
