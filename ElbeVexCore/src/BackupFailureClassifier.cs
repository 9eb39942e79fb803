/*
 * Maps a backup failure to one of the BackupFailureCategory values and returns the fixed pair of
 * messages for that category. Classify flattens an exception and its inner exceptions into a list
 * and tries ClassifyByType on each one in order, taking the first match. If none matches, it joins
 * every type name and message into one string and passes it to the same keyword rules that
 * ClassifyMessage uses. ClassifyText tests keywords in a fixed order, so the first rule that fits
 * wins. AccessDenied and IsDestination use the job's local destination path to split access and
 * not-found failures, and Create turns the category into a BackupFailureInfo.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace ElbeVex.Core
{
    /// <summary>
    /// Sorts backup failures (exceptions or message text) into a <see cref="BackupFailureCategory"/> with a
    /// user message (job status, logs) and a short notification message (tray). Each user message is
    /// classified back into its own category, because the App classifies the text the Service reports.
    /// </summary>
    public static class BackupFailureClassifier
    {
        /// <summary>
        /// Matches "nas" only as a whole word, so text such as "dynasty" does not count as a NAS
        /// mention in the credentials rule.
        /// </summary>
        private static readonly Regex NasWord = new(@"\bnas\b", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);

        /// <summary>
        /// Type checks win over text. The first exception in the flattened chain that
        /// ClassifyByType recognizes decides the category, even when a later inner exception would
        /// also match. A null exception gives Unknown.
        /// </summary>
        public static BackupFailureInfo Classify(Exception? exception, ProviderType? provider = null, string? localFolderPath = null)
        {
            if (exception == null)
                return Create(BackupFailureCategory.Unknown);

            var chain = new List<Exception>();
            Flatten(exception, chain);

            // Example: an AggregateException holding an HttpRequestException with status 401 does
            // not match by itself, so the loop moves on and the inner exception gives
            // AuthenticationRequired.
            foreach (var ex in chain)
            {
                var category = ClassifyByType(ex, provider, localFolderPath);
                if (category.HasValue)
                    return Create(category.Value);
            }

            var messages = new List<string>();
            // The type name is kept in the text, so keywords can match it too. An
            // InvalidOperationException with the message "No token" becomes
            // "InvalidOperationException: No token", which the sign-in rule sorts as
            // AuthenticationRequired.
            foreach (var ex in chain)
                messages.Add(ex.GetType().Name + ": " + ex.Message);

            // The " | " separator only divides the entries. The text rules match anywhere in the
            // joined string, so a keyword from any exception in the chain can decide the category.
            return ClassifyMessage(string.Join(" | ", messages), provider, localFolderPath);
        }

        /// <summary>
        /// Takes text reported elsewhere, such as a user message produced by Create. A null message
        /// is treated as empty and gives Unknown.
        /// </summary>
        public static BackupFailureInfo ClassifyMessage(string? message, ProviderType? provider = null, string? localFolderPath = null)
        {
            return Create(ClassifyText(message ?? string.Empty, provider, localFolderPath));
        }

        /// <summary>
        /// Walks depth first, with each outer exception before its inner ones. For an
        /// AggregateException every entry of InnerExceptions is walked rather than InnerException,
        /// which reaches only the first.
        /// </summary>
        private static void Flatten(Exception exception, List<Exception> chain)
        {
            // Caps the list at 16 entries, so a wide aggregate or a deep chain cannot make the
            // list, or the joined message text, grow without bound.
            if (chain.Count >= 16)
                return;

            chain.Add(exception);

            if (exception is AggregateException aggregate)
            {
                foreach (var inner in aggregate.InnerExceptions)
                    Flatten(inner, chain);
            }
            else if (exception.InnerException != null)
            {
                Flatten(exception.InnerException, chain);
            }
        }

        /// <summary>
        /// Returns null when the type gives no certain answer, so the caller tries the next
        /// exception and finally the text rules.
        /// </summary>
        private static BackupFailureCategory? ClassifyByType(Exception ex, ProviderType? provider, string? localFolderPath)
        {
            switch (ex)
            {
                // TaskCanceledException derives from OperationCanceledException, so this guarded
                // case must come first. A cancellation caused by a timeout counts as a network
                // failure, not as a cancel.
                case TaskCanceledException when ex.InnerException is TimeoutException:
                    return BackupFailureCategory.NetworkUnavailable;
                case OperationCanceledException:
                    return BackupFailureCategory.Cancelled;
                case PathTooLongException:
                    return BackupFailureCategory.PathTooLong;
                case UnauthorizedAccessException:
                    // The Google sign-in bootstrap reports a missing token this way (the session factories'
                    // InvalidOperationException is sorted by its text).
                    return IsSignInText(ex.Message.ToLowerInvariant())
                        ? BackupFailureCategory.AuthenticationRequired
                        : AccessDenied(ex.Message, localFolderPath);
                // These types derive from IOException but are decided here, so they never reach
                // the HRESULT check below. If the message contains the job's local destination
                // path, the destination is gone; otherwise a source is missing.
                case DirectoryNotFoundException:
                case FileNotFoundException:
                case DriveNotFoundException:
                    return IsDestination(ex.Message, localFolderPath)
                        ? BackupFailureCategory.DestinationUnavailable
                        : BackupFailureCategory.SourceMissing;
                // An unmapped status such as 404 makes this method return null at once rather than
                // falling through to the network case below. The loop then goes on to the next
                // exception.
                case HttpRequestException http when http.StatusCode.HasValue:
                    return ClassifyHttpStatus((int)http.StatusCode.Value);
                case HttpRequestException:
                case SocketException:
                case TimeoutException:
                    return BackupFailureCategory.NetworkUnavailable;
                case CryptographicException:
                    return BackupFailureCategory.EncryptionConfiguration;
                case InvalidDataException:
                    return BackupFailureCategory.CompressionFailed;
            }

            // Matched by type name alone, so any exception type with one of these names qualifies,
            // whatever its namespace.
            string typeName = ex.GetType().Name;
            if (typeName == "MsalUiRequiredException" || typeName == "TokenResponseException")
                return BackupFailureCategory.AuthenticationRequired;

            if (typeName == "ZipException")
                return BackupFailureCategory.CompressionFailed;

            // Example: HResult 0x80070070 passes the mask test, and its low word 0x70 is 112,
            // which gives DestinationStorageFull. An IOException with another high word, or with a
            // low word not listed here, falls through to null.
            if (ex is IOException && (ex.HResult & 0xFFFF0000) == 0x80070000)
            {
                // Windows error codes carried in the HRESULT (0x8007xxxx) of IO errors.
                switch (ex.HResult & 0xFFFF)
                {
                    case 5:
                        return AccessDenied(ex.Message, localFolderPath);
                    case 39:
                    case 112:
                        return BackupFailureCategory.DestinationStorageFull;
                    // Code 1295 depends on the provider. With a known provider other than
                    // LocalNetwork it means cloud storage is full; with no provider or
                    // LocalNetwork it means the local destination is full.
                    case 1295:
                        return provider.HasValue && provider.Value != ProviderType.LocalNetwork
                            ? BackupFailureCategory.CloudStorageFull
                            : BackupFailureCategory.DestinationStorageFull;
                    case 206:
                        return BackupFailureCategory.PathTooLong;
                    case 53:
                    case 67:
                        return BackupFailureCategory.DestinationUnavailable;
                    case 59:
                    case 64:
                    case 1231:
                    case 1232:
                        return BackupFailureCategory.NetworkUnavailable;
                    case 86:
                    case 1326:
                        return BackupFailureCategory.NasCredentialsInvalid;
                    case 1219:
                        return BackupFailureCategory.NasCredentialConflict;
                }
            }

            return null;
        }

        /// <summary>
        /// Switch arms are tried in order, so 507 is claimed before the &gt;= 500 arm. Status 408
        /// and every other 5xx count as network trouble, and any other status gives null.
        /// </summary>
        private static BackupFailureCategory? ClassifyHttpStatus(int status)
        {
            return status switch
            {
                401 => BackupFailureCategory.AuthenticationRequired,
                403 => BackupFailureCategory.PermissionDenied,
                429 => BackupFailureCategory.RateLimited,
                507 => BackupFailureCategory.CloudStorageFull,
                408 or >= 500 => BackupFailureCategory.NetworkUnavailable,
                _ => null
            };
        }

        /// <summary>
        /// Rules run in a fixed order and the first match wins, so moving one can change results,
        /// including the round trip of Create's user messages. For example, the
        /// DestinationUnavailable message mentions a network share, so the destination rule must
        /// stay ahead of the generic network rule. Likewise NasCredentialConflict must precede
        /// NasCredentialsInvalid, because the conflict message also names NAS credentials.
        /// </summary>
        private static BackupFailureCategory ClassifyText(string message, ProviderType? provider, string? localFolderPath)
        {
            // Keywords are written in lower case to match this text. The original message still
            // goes to AccessDenied and IsDestination.
            string text = message.ToLowerInvariant();

            if (string.IsNullOrWhiteSpace(text))
                return BackupFailureCategory.Unknown;

            if (text.Contains("license") || text.Contains("licence"))
                return BackupFailureCategory.LicenseExpired;

            // Any "cancel" substring counts, so "cancelled" and "canceled" both match.
            if (text.Contains("cancel"))
                return BackupFailureCategory.Cancelled;

            // The win32error= tokens catch reported text carrying the same codes that
            // ClassifyByType reads from an HRESULT.
            if (text.Contains("win32error=1219") || text.Contains("different credentials") || text.Contains("credential conflict"))
                return BackupFailureCategory.NasCredentialConflict;

            if (text.Contains("win32error=1326") || text.Contains("win32error=86") || text.Contains("logon failure")
                || text.Contains("user name or password is incorrect")
                || (NasWord.IsMatch(text) && (text.Contains("credential") || text.Contains("username") || text.Contains("password"))))
                return BackupFailureCategory.NasCredentialsInvalid;

            if (text.Contains("archive password") || text.Contains("encryption") || text.Contains("decrypt"))
                return BackupFailureCategory.EncryptionConfiguration;

            if (text.Contains("too long"))
                return BackupFailureCategory.PathTooLong;

            if (text.Contains("rate limit") || text.Contains("ratelimit") || text.Contains("too many requests")
                || text.Contains("activitylimitreached") || text.Contains("limiting requests"))
                return BackupFailureCategory.RateLimited;

            // With no provider, provider != LocalNetwork is true, so a bare "quota" counts as
            // cloud storage. Only a LocalNetwork job sends it on to DestinationStorageFull below.
            if (text.Contains("cloud storage") || text.Contains("storagequotaexceeded") || text.Contains("quotalimitreached")
                || text.Contains("insufficient storage") || text.Contains("insufficient space") || text.Contains("insufficientstorage")
                || (text.Contains("quota") && provider != ProviderType.LocalNetwork))
                return BackupFailureCategory.CloudStorageFull;

            if (text.Contains("not enough space") || text.Contains("no space left") || text.Contains("disk is full")
                || text.Contains("drive is full") || text.Contains("disk full") || text.Contains("quota"))
                return BackupFailureCategory.DestinationStorageFull;

            // Because "token" and "authentication" are broad words, this test sits after the more
            // specific storage and credential rules. It takes any remaining text that contains
            // them.
            if (IsSignInText(text))
                return BackupFailureCategory.AuthenticationRequired;

            // Any "permission" text lands here, including the PermissionDenied user message.
            // AccessDenied then returns it to PermissionDenied because that message contains
            // "destination".
            if ((text.Contains("access") && text.Contains("denied")) || text.Contains("permission"))
                return AccessDenied(message, localFolderPath);

            // UNC phrases and destination wording are checked before the generic network rule, so
            // these stay destination failures.
            if (text.Contains("network path was not found") || text.Contains("network name cannot be found")
                || (text.Contains("destination") && (text.Contains("not available") || text.Contains("not configured")
                    || text.Contains("could not be") || text.Contains("not found") || text.Contains("reselect"))))
                return BackupFailureCategory.DestinationUnavailable;

            if (text.Contains("network") || text.Contains("internet") || text.Contains("connection") || text.Contains("connectivity")
                || text.Contains("unreachable") || text.Contains("could not be reached") || text.Contains("timed out")
                || text.Contains("no such host") || text.Contains("name resolution"))
                return BackupFailureCategory.NetworkUnavailable;

            // Reached only when no destination phrase matched above, so the job's local
            // destination path in the message is the remaining way to call this a destination
            // failure.
            if (text.Contains("could not find") || text.Contains("not found") || text.Contains("does not exist")
                || text.Contains("no longer exists") || text.Contains("no such file"))
                return IsDestination(message, localFolderPath)
                    ? BackupFailureCategory.DestinationUnavailable
                    : BackupFailureCategory.SourceMissing;

            if (text.Contains("retention"))
                return BackupFailureCategory.RetentionIssue;

            // Staging reports sources it could not copy (missing or unreadable) before any archive exists.
            if (text.Contains("source item"))
                return BackupFailureCategory.SourceMissing;

            // This is the last keyword rule because "archive" also appears in other messages; the
            // encryption rule above claims "archive password" first.
            if (text.Contains("zip") || text.Contains("archive") || text.Contains("compress"))
                return BackupFailureCategory.CompressionFailed;

            return BackupFailureCategory.Unknown;
        }

        /// <summary>
        /// Expects lower-case text; both callers lowercase it before calling.
        /// </summary>
        private static bool IsSignInText(string text)
        {
            return text.Contains("invalid_grant") || text.Contains("expired or revoked") || text.Contains("unauthorized")
                || text.Contains("invalidauthenticationtoken") || text.Contains("sign-in") || text.Contains("sign in")
                || text.Contains("re-link") || text.Contains("authentication") || text.Contains("token")
                || text.Contains("no linked cloud account");
        }

        /// <summary>
        /// Example: "Access to the path 'C:\Data\a.txt' is denied." with destination D:\Backups
        /// contains neither "source" nor the destination, but it contains "path", so it gives
        /// SourceAccessDenied.
        /// </summary>
        private static BackupFailureCategory AccessDenied(string message, string? localFolderPath)
        {
            string text = message.ToLowerInvariant();

            if (text.Contains("source"))
                return BackupFailureCategory.SourceAccessDenied;

            if (text.Contains("destination") || IsDestination(message, localFolderPath))
                return BackupFailureCategory.PermissionDenied;

            // A path that is not the destination is one of the job's sources.
            return text.Contains("path") ? BackupFailureCategory.SourceAccessDenied : BackupFailureCategory.PermissionDenied;
        }

        /// <summary>
        /// Example: "D:\Backups\" becomes "D:\Backups" and matches a message naming
        /// 'd:\backups\job1'. A path made only of separators trims to empty and never matches, and
        /// with no destination the answer is always false.
        /// </summary>
        private static bool IsDestination(string message, string? localFolderPath)
        {
            if (string.IsNullOrWhiteSpace(localFolderPath))
                return false;

            string destination = localFolderPath.Trim().TrimEnd('\\', '/');
            return destination.Length > 0 && message.Contains(destination, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Every listed category gets a user message and a shorter notification message. Any
        /// category without its own arm, Unknown included, gets the Unknown category and texts.
        /// </summary>
        private static BackupFailureInfo Create(BackupFailureCategory category)
        {
            return category switch
            {
                BackupFailureCategory.Cancelled => new BackupFailureInfo(category,
                    "The backup was cancelled.",
                    "Backup was cancelled."),
                BackupFailureCategory.LicenseExpired => new BackupFailureInfo(category,
                    "The license has expired or is not valid. Renew the license to continue backups.",
                    "Backup stopped: the license has expired."),
                BackupFailureCategory.AuthenticationRequired => new BackupFailureInfo(category,
                    "The cloud account sign-in has expired or was revoked. Re-link the account in Accounts.",
                    "Backup failed: sign in to the cloud account again."),
                BackupFailureCategory.CloudStorageFull => new BackupFailureInfo(category,
                    "The cloud storage is full. Free up space or upgrade the storage plan.",
                    "Backup failed: cloud storage is full."),
                BackupFailureCategory.DestinationStorageFull => new BackupFailureInfo(category,
                    "The backup drive is full. Free up space on the destination or staging drive.",
                    "Backup failed: the backup drive is full."),
                BackupFailureCategory.PermissionDenied => new BackupFailureInfo(category,
                    "Access to the destination was denied. Check the folder permissions.",
                    "Backup failed: access to the destination was denied."),
                BackupFailureCategory.NetworkUnavailable => new BackupFailureInfo(category,
                    "The network connection is unavailable or the cloud service could not be reached.",
                    "Backup failed: no network connection."),
                BackupFailureCategory.DestinationUnavailable => new BackupFailureInfo(category,
                    "The backup destination is not available. Check that the drive or network share is connected and the destination is set.",
                    "Backup failed: the destination is not available."),
                BackupFailureCategory.SourceMissing => new BackupFailureInfo(category,
                    "A source folder or file no longer exists. Check the job's sources.",
                    "Backup failed: a source folder is missing."),
                BackupFailureCategory.SourceAccessDenied => new BackupFailureInfo(category,
                    "Access to a source file or folder was denied.",
                    "Backup failed: a source could not be read (access denied)."),
                BackupFailureCategory.NasCredentialsInvalid => new BackupFailureInfo(category,
                    "The NAS username or password was rejected or is incomplete. Update the NAS credentials in the job.",
                    "Backup failed: NAS credentials were rejected."),
                BackupFailureCategory.NasCredentialConflict => new BackupFailureInfo(category,
                    "Windows already has a session to the NAS with different credentials. Disconnect it or use the same account.",
                    "Backup failed: NAS credential conflict."),
                BackupFailureCategory.RateLimited => new BackupFailureInfo(category,
                    "The cloud service is limiting requests. Try again later.",
                    "Backup failed: the cloud service is busy. Try again later."),
                BackupFailureCategory.EncryptionConfiguration => new BackupFailureInfo(category,
                    "The backup encryption settings need attention: the archive password is missing or invalid.",
                    "Backup failed: encryption settings need attention."),
                BackupFailureCategory.CompressionFailed => new BackupFailureInfo(category,
                    "The backup archive could not be created.",
                    "Backup failed while creating the archive."),
                BackupFailureCategory.PathTooLong => new BackupFailureInfo(category,
                    "A file path is too long to back up. Shorten the folder names or the path.",
                    "Backup failed: a file path is too long."),
                BackupFailureCategory.RetentionIssue => new BackupFailureInfo(category,
                    "Old backups could not be removed by the retention policy.",
                    "Retention cleanup failed. Open Logs for details."),
                _ => new BackupFailureInfo(BackupFailureCategory.Unknown,
                    "The backup failed because of an unexpected error. Open Logs for details.",
                    "Backup failed. Open Logs for details.")
            };
        }
    }
}
