/*
 * Gives the backup code cloud-storage operations over one OneDrive account through Microsoft
 * Graph. Each operation that reaches the drive first calls ConnectAsync, which builds the Graph
 * client once and caches the account's drive id. IsReadyAsync clears the drive id to force a fresh
 * round trip; RevokeAccessAsync clears both client and drive id. Folder listing and retention
 * share GetAllChildrenAsync, which follows paging links until the last page. Uploads choose one
 * PUT or a sliced upload session by file size. Retention deletes only items whose names begin with
 * a run time stamp older than the cutoff.
 */
using ElbeVex.Core;
using Microsoft.Extensions.Logging;
using Microsoft.Graph;
using Microsoft.Graph.Drives.Item.Items.Item.CreateUploadSession;
using Microsoft.Graph.Models;
using Microsoft.Kiota.Abstractions;
using Microsoft.Kiota.Abstractions.Authentication;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ElbeVex.Service
{
    /// <summary>
    /// OneDrive storage for one linked account, through Microsoft Graph with tokens taken silently from the App's sign-in.
    /// Folder ids are drive item ids ("root" is the top of the drive); relative paths are below the drive root.
    /// </summary>
    public class OneDriveService : ICloudStorageService
    {
        private const string DefaultGraphUrl = "https://graph.microsoft.com/v1.0";
        private const string RootId = "root";
        /// <summary>
        /// 4 MiB is 4,194,304 bytes; a file of exactly that size still goes in one PUT, and one
        /// byte more uses an upload session.
        /// </summary>
        private const long SimpleUploadLimit = 4 * 1024 * 1024;
        /// <summary>
        /// 12 × 320 KiB is 3,932,160 bytes. A 10 MiB file (10,485,760 bytes) is therefore sent as
        /// two full slices and a last slice of 2,621,440 bytes.
        /// </summary>
        private const int UploadSliceSize = 12 * 320 * 1024; // upload session slices must be multiples of 320 KiB
        /// <summary>
        /// The stamp is 19 characters long; EnforceRetentionAsync relies on that length and on the
        /// '_' after it.
        /// </summary>
        private const string RunStampFormat = "yyyy-MM-dd_HH-mm-ss"; // destination run names: <stamp>_<job name>[.zip]

        /// <summary>
        /// Static so that every instance and account shares one HttpClient and its connections.
        /// </summary>
        private static readonly HttpClient GraphHttpClient = GraphClientFactory.Create();

        private readonly ILogger<OneDriveService> _logger;
        private readonly CloudAccount _account;
        private readonly OneDriveTokenStorageProvisioner _tokenStorageProvisioner;
        /// <summary>
        /// Null until the first ConnectAsync; a null value makes ConnectAsync rebuild it.
        /// </summary>
        private GraphServiceClient? _client;
        private string? _driveId;

        public OneDriveService(ILogger<OneDriveService> logger, CloudAccount account, OneDriveTokenStorageProvisioner tokenStorageProvisioner)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _account = account ?? throw new ArgumentNullException(nameof(account));
            _tokenStorageProvisioner = tokenStorageProvisioner ?? throw new ArgumentNullException(nameof(tokenStorageProvisioner));
        }

        public Exception? LastReadinessException { get; private set; }

        /// <summary>Takes a token from the App's cache (refreshing it when due) and reads the account's drive.</summary>
        public async Task<bool> IsReadyAsync()
        {
            try
            {
                // Without this reset, ConnectAsync would return cached values and make no request,
                // so the check would prove nothing about the token or the drive.
                _driveId = null;
                await ConnectAsync();
                LastReadinessException = null;
                return true;
            }
            catch (Exception ex)
            {
                // Kept for callers that need the reason behind a false result.
                LastReadinessException = ex;
                _logger.LogWarning(ex, "OneDrive is not ready for account {AccountId}.", _account.AccountId);
                return false;
            }
        }

        /// <summary>
        /// Not async, so the exception is thrown at the call itself rather than returned in a
        /// faulted task.
        /// </summary>
        public Task<string> GetManualAuthUrlAsync() =>
            throw new NotSupportedException("OneDrive accounts are signed in by the App.");

        public Task ExchangeCodeForTokenAsync(string code) =>
            throw new NotSupportedException("OneDrive accounts are signed in by the App.");

        public async Task RevokeAccessAsync()
        {
            await _tokenStorageProvisioner.SignOutAsync(_account);
            // Forces the next operation to build a new client and read the drive again.
            _client = null;
            _driveId = null;
        }

        public Task<CloudFolder> GetRootFolderAsync() =>
            Task.FromResult(new CloudFolder { Id = RootId, Name = "OneDrive", RelativePath = string.Empty });

        public async Task<List<CloudFolder>> ListFoldersAsync(string parentId)
        {
            var (client, driveId) = await ConnectAsync();
            // A blank parent id means the drive root.
            string folderId = string.IsNullOrWhiteSpace(parentId) ? RootId : parentId;
            string parentPath = await OneDriveDriveItemHelper.GetRelativePathFromFolderIdAsync(client, driveId, folderId);

            // Files are dropped. Only children with a folder facet and an id remain, and
            // GetAllChildrenAsync selects the folder field so that this facet is filled in.
            return (await GetAllChildrenAsync(client, driveId, folderId))
                .Where(item => item.Folder != null && !string.IsNullOrWhiteSpace(item.Id))
                .Select(item => new CloudFolder
                {
                    Id = item.Id!,
                    Name = item.Name ?? string.Empty,
                    RelativePath = OneDriveDriveItemHelper.CombineRelativePath(parentPath, item.Name ?? string.Empty)
                })
                .ToList();
        }

        /// <summary>Creates the folder, or returns the id of the folder of that name already in the parent.</summary>
        public async Task<string> CreateFolderAsync(string folderName, string? parentFolderId = null)
        {
            var (client, driveId) = await ConnectAsync();
            string parentId = string.IsNullOrWhiteSpace(parentFolderId) ? RootId : parentFolderId;
            string? folderId;

            try
            {
                var created = await OneDriveDriveItemHelper.CreateChildFolderAsync(
                    client,
                    driveId,
                    parentId,
                    new DriveItem
                    {
                        Name = folderName,
                        Folder = new Folder(),
                        AdditionalData = new Dictionary<string, object> { ["@microsoft.graph.conflictBehavior"] = "fail" }
                    });
                folderId = created?.Id;
            }
            catch (ApiException ex) when (OneDriveDriveItemHelper.IsConflict(ex))
            {
                folderId = await OneDriveDriveItemHelper.TryResolveChildFolderIdByPathAsync(client, driveId, parentId, folderName);
            }

            // If neither the create nor the lookup gives an id, the caller gets an IOException
            // rather than an empty id.
            return string.IsNullOrWhiteSpace(folderId)
                ? throw new IOException($"OneDrive folder '{folderName}' could not be created (an item of that name may already exist).")
                : folderId;
        }

        public async Task<string> GetFolderNameByIdAsync(string folderId)
        {
            var (client, driveId) = await ConnectAsync();
            var item = await OneDriveDriveItemHelper.GetItemByIdAsync(client, driveId, folderId);
            return item?.Name ?? string.Empty;
        }

        public async Task<string> GetFolderPathAsync(string folderId)
        {
            var (client, driveId) = await ConnectAsync();
            return await OneDriveDriveItemHelper.GetRelativePathFromFolderIdAsync(client, driveId, folderId);
        }

        public async Task DeleteFolderAsync(string folderId)
        {
            var (client, driveId) = await ConnectAsync();
            await OneDriveDriveItemHelper.DeleteItemByIdAsync(client, driveId, folderId);
        }

        /// <summary>False when the folder is gone or cannot be checked; never throws.</summary>
        public async Task<bool> FolderExistsAsync(string folderId)
        {
            try
            {
                var (client, driveId) = await ConnectAsync();
                return await OneDriveDriveItemHelper.TryGetFolderAsync(client, driveId, folderId, _logger, _account.AccountId) != null;
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Could not check OneDrive folder {FolderId} for account {AccountId}.", folderId, _account.AccountId);
                return false;
            }
        }

        /// <summary>Finds or creates each folder of the path below rootFolderId (default: the drive root); "" on failure.</summary>
        public async Task<string> EnsureFolderPathAsync(string relativePath, string? rootFolderId = null)
        {
            try
            {
                var (client, driveId) = await ConnectAsync();
                string currentId = string.IsNullOrWhiteSpace(rootFolderId) ? RootId : rootFolderId;

                // For "Backups/PC1" from the root, the loop finds or creates "Backups" under the
                // root, then "PC1" under it, and returns the id of "PC1". A path with no segments
                // returns the starting id.
                foreach (string segment in OneDriveDriveItemHelper.SplitPathSegments(relativePath))
                {
                    string existingId = await OneDriveDriveItemHelper.TryResolveChildFolderIdByPathAsync(client, driveId, currentId, segment);
                    // A folder created by someone else between the lookup and the create still
                    // resolves, because CreateFolderAsync turns the conflict into the existing id.
                    currentId = string.IsNullOrWhiteSpace(existingId) ? await CreateFolderAsync(segment, currentId) : existingId;
                }

                return currentId;
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Could not ensure OneDrive path '{RelativePath}' for account {AccountId}.", relativePath, _account.AccountId);
                // Callers must check for "" because this method logs errors instead of throwing
                // them.
                return string.Empty;
            }
        }

        /// <summary>Uploads under the file's own name, replacing an older file of that name.</summary>
        public async Task UploadFileAsync(
            string filePath,
            string folderId,
            IProgress<CloudUploadProgress>? progress = null,
            CancellationToken cancellationToken = default)
        {
            var (client, driveId) = await ConnectAsync();
            string name = Path.GetFileName(filePath);
            // Addresses the child by name inside folderId, so both upload paths write to that name
            // in that folder.
            var target = client.Drives[driveId].Items[folderId].ItemWithPath(name);

            // FileShare.Read lets other readers open the file but blocks writers while it is being
            // uploaded.
            await using var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
            long totalBytes = stream.Length;
            progress?.Report(new CloudUploadProgress(filePath, totalBytes, 0, false, $"Uploading {name}"));

            if (totalBytes <= SimpleUploadLimit)
            {
                await target.Content.PutAsync(stream, cancellationToken: cancellationToken);
            }
            else
            {
                var session = await target.CreateUploadSession.PostAsync(
                    new CreateUploadSessionPostRequestBody
                    {
                        Item = new DriveItemUploadableProperties
                        {
                            AdditionalData = new Dictionary<string, object> { ["@microsoft.graph.conflictBehavior"] = "replace" }
                        }
                    },
                    cancellationToken: cancellationToken);

                var uploadTask = new LargeFileUploadTask<DriveItem>(session, stream, UploadSliceSize, client.RequestAdapter);
                var sliceProgress = new SliceProgress(sent => progress?.Report(new CloudUploadProgress(filePath, totalBytes, sent, false, $"Uploading {name}")));
                var result = await uploadTask.UploadAsync(sliceProgress, cancellationToken: cancellationToken);
                // A session that ends unsuccessfully raises an IOException, so the final completed
                // progress report is never sent for it.
                if (!result.UploadSucceeded)
                {
                    throw new IOException($"The OneDrive upload of '{name}' did not complete.");
                }
            }

            progress?.Report(new CloudUploadProgress(filePath, totalBytes, totalBytes, true, $"Uploaded {name}"));
        }

        /// <summary>
        /// Deletes the backup runs in the folder (names starting with the run time stamp) older than retentionDays, judged
        /// by that stamp; other items are left alone.
        /// </summary>
        public async Task<RetentionExecutionResult> EnforceRetentionAsync(string folderId, int retentionDays)
        {
            var result = new RetentionExecutionResult(retentionDays);
            // Zero or negative days turns retention off: an empty result is returned before any
            // connection is made.
            if (retentionDays <= 0)
            {
                return result;
            }

            var (client, driveId) = await ConnectAsync();
            // Local time, to match the stamps, which are parsed as local times.
            var cutoff = DateTime.Now.AddDays(-retentionDays);

            foreach (var item in await GetAllChildrenAsync(client, driveId, folderId))
            {
                result.RecordScanned();
                string name = item.Name ?? string.Empty;

                // With retention of 30 days, "<stamp 40 days old>_Nightly.zip" is deleted.
                // "notes.txt" is too short and "<stamp>.zip" has no '_' after the stamp, so both
                // are skipped. A stamp exactly at the cutoff is skipped, so only strictly older
                // runs go.
                if (name.Length <= RunStampFormat.Length || name[RunStampFormat.Length] != '_' ||
                    !DateTime.TryParseExact(name.Substring(0, RunStampFormat.Length), RunStampFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out var runTime) ||
                    runTime >= cutoff)
                {
                    result.RecordSkipped();
                    continue;
                }

                try
                {
                    // Files and folders alike are deleted, since a run can be either a zip or a
                    // copied folder.
                    await OneDriveDriveItemHelper.DeleteItemByIdAsync(client, driveId, item.Id!);
                    result.RecordDeleted($"Deleted old backup '{name}'.");
                }
                catch (ApiException ex)
                {
                    _logger.LogWarning(ex, "Retention could not delete OneDrive item {ItemId}.", item.Id);
                    result.RecordFailed(OneDriveDriveItemHelper.IsAccessDenied(ex)
                        ? $"Access denied while deleting old backup '{name}'."
                        : $"Could not delete old backup '{name}': {ex.Message}");
                }
            }

            return result;
        }

        private async Task<(GraphServiceClient Client, string DriveId)> ConnectAsync()
        {
            if (_client == null)
            {
                // ELBEVEX_GRAPH_URL, when set and non-empty, replaces the default base address,
                // with trailing slashes trimmed. Its host becomes the only host the token provider
                // serves.
                string graphUrl = Environment.GetEnvironmentVariable("ELBEVEX_GRAPH_URL") is { Length: > 0 } url ? url.TrimEnd('/') : DefaultGraphUrl;
                var tokens = new AccountTokenProvider(_tokenStorageProvisioner, _account, new Uri(graphUrl).Host);
                _client = new GraphServiceClient(GraphHttpClient, new BaseBearerTokenAuthenticationProvider(tokens), graphUrl);
            }

            if (_driveId == null)
            {
                var drive = await _client.Me.Drive.GetAsync();
                // A missing or blank id throws before the assignment, so _driveId stays null and
                // the next call tries again.
                _driveId = string.IsNullOrWhiteSpace(drive?.Id)
                    ? throw new InvalidOperationException($"OneDrive returned no drive for account '{_account.AccountId}'.")
                    : drive.Id;
            }

            return (_client, _driveId);
        }

        private static async Task<List<DriveItem>> GetAllChildrenAsync(GraphServiceClient client, string driveId, string folderId)
        {
            var items = new List<DriveItem>();
            var page = await OneDriveDriveItemHelper.GetChildrenAsync(
                client,
                driveId,
                folderId,
                static (dynamic requestConfiguration) =>
                {
                    // Only the fields the callers read are requested, keeping each page small.
                    requestConfiguration.QueryParameters.Select = new[]
                    {
                        "id",
                        "name",
                        "folder",
                        "file"
                    };
                });

            while (page != null)
            {
                // A page without a value list counts as empty rather than ending the listing.
                items.AddRange(page.Value ?? new List<DriveItem>());
                if (string.IsNullOrEmpty(page.OdataNextLink))
                {
                    break;
                }

                // Follows the next-page link until a page comes back without one.
                page = await client.Drives[driveId].Items[folderId].Children.WithUrl(page.OdataNextLink).GetAsync();
            }

            return items;
        }

        private sealed class AccountTokenProvider : IAccessTokenProvider
        {
            private readonly OneDriveTokenStorageProvisioner _provisioner;
            private readonly CloudAccount _account;

            public AccountTokenProvider(OneDriveTokenStorageProvisioner provisioner, CloudAccount account, string graphHost)
            {
                _provisioner = provisioner;
                _account = account;
                AllowedHostsValidator = new AllowedHostsValidator(new[] { graphHost });
            }

            public AllowedHostsValidator AllowedHostsValidator { get; }

            public async Task<string> GetAuthorizationTokenAsync(Uri uri, Dictionary<string, object>? additionalAuthenticationContext = null, CancellationToken cancellationToken = default)
            {
                // Any other host gets an empty token, so the access token is acquired only for
                // requests to the Graph host.
                if (!AllowedHostsValidator.IsUrlHostValid(uri))
                {
                    return string.Empty;
                }

                // Each request gets its token through the provisioner, which reads the account's
                // token cache and refreshes the token when MSAL finds it due.
                return (await _provisioner.AcquireTokenSilentAsync(_account, cancellationToken)).AccessToken;
            }
        }

        // Reports upload-session progress on the uploading thread (Progress<T> would post it to the thread pool).
        private sealed class SliceProgress : IProgress<long>
        {
            private readonly Action<long> _report;

            public SliceProgress(Action<long> report)
            {
                _report = report;
            }

            /// <summary>
            /// Calls the delegate directly with the bytes sent so far, on the uploading thread.
            /// </summary>
            public void Report(long value) => _report(value);
        }
    }
}
