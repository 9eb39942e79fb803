/*
 * Keeps one Google account's backups on Google Drive, below a managed folder that sits directly
 * under the Drive root. A Drive client is built lazily through the session factory and cached in
 * _drive. A failed readiness check, a code exchange or a revoke clears it, so the next call
 * rebuilds it from the stored token. The managed root's id is looked up or created once and cached
 * in _managedRootId; folder calls default to it when no parent is given, and relative paths are
 * built by walking parents up to it. Every listing goes through ListChildrenAsync, which reads all
 * result pages.
 */
using ElbeVex.Core;
using Google;
using Google.Apis.Drive.v3;
using Google.Apis.Upload;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using DriveFile = Google.Apis.Drive.v3.Data.File;

namespace ElbeVex.Service
{
    /// <summary>
    /// Google Drive storage for one linked account. Everything lives below the managed "ElbeVex" folder at the top of
    /// the user's Drive; relative paths (CloudFolder.RelativePath, job.DestinationFolderPath) are relative to it.
    /// </summary>
    public class GoogleDriveService : ICloudStorageService
    {
        /// <summary>
        /// Drive's MIME type for folders; folder queries, folder creation and FolderExistsAsync all
        /// compare against it.
        /// </summary>
        private const string FolderMimeType = "application/vnd.google-apps.folder";
        /// <summary>
        /// Name of the folder under the Drive root that holds everything; GetManagedRootIdAsync
        /// finds or creates it.
        /// </summary>
        private const string ManagedRootFolderName = "ElbeVex";
        /// <summary>
        /// Used both when building the consent URL and when exchanging the code; the OAuth token
        /// endpoint requires the same redirect in both requests.
        /// </summary>
        private const string RedirectUri = "http://localhost:8080/";

        // Destination run names: yyyy-MM-dd_HH-mm-ss_<job name> (folder) or the same + ".zip".
        private static readonly Regex RunNamePattern = new(@"^\d{4}-\d{2}-\d{2}_\d{2}-\d{2}-\d{2}_", RegexOptions.Compiled);

        private readonly ILogger<GoogleDriveService> _logger;
        private readonly CloudAccount _account;
        private readonly GoogleDriveSessionFactory _sessionFactory;
        /// <summary>
        /// Cached client; null means the next GetDriveAsync creates a new one from the stored
        /// token, refreshing it if stale.
        /// </summary>
        private DriveService? _drive;
        /// <summary>
        /// Cached id of the managed root; once set it is never cleared for the life of this
        /// instance.
        /// </summary>
        private string? _managedRootId;

        public GoogleDriveService(ILogger<GoogleDriveService> logger, CloudAccount account, GoogleDriveSessionFactory sessionFactory)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _account = account ?? throw new ArgumentNullException(nameof(account));
            _sessionFactory = sessionFactory ?? throw new ArgumentNullException(nameof(sessionFactory));
        }

        /// <summary>
        /// Exception from the most recent failed IsReadyAsync; a successful check sets it back to
        /// null.
        /// </summary>
        public Exception? LastReadinessException { get; private set; }

        /// <summary>
        /// A minimal About request that asks only for the user's email; it succeeds only if the
        /// token loads, can be refreshed and is accepted by Drive.
        /// </summary>
        public async Task<bool> IsReadyAsync()
        {
            try
            {
                var drive = await GetDriveAsync();
                var request = drive.About.Get();
                request.Fields = "user(emailAddress)";
                await request.ExecuteAsync();

                LastReadinessException = null;
                return true;
            }
            catch (Exception ex)
            {
                // Dropping the cached client makes the next call rebuild credentials, for example
                // after the user signs in again.
                _drive = null;
                LastReadinessException = ex;
                _logger.LogWarning(ex, "Google Drive is not ready for account {AccountId}.", _account.AccountId);
                return false;
            }
        }

        /// <summary>
        /// Builds the consent URL from a fresh flow; the code the user brings back from it goes to
        /// ExchangeCodeForTokenAsync.
        /// </summary>
        public Task<string> GetManualAuthUrlAsync()
        {
            var flow = _sessionFactory.CreateFlow(_account);
            return Task.FromResult(flow.CreateAuthorizationCodeRequest(RedirectUri).Build().ToString());
        }

        public async Task ExchangeCodeForTokenAsync(string code)
        {
            var flow = _sessionFactory.CreateFlow(_account);
            // The flow saves the received token in its file data store under CredentialKey, where
            // CreateCredentialAsync later looks for it.
            await flow.ExchangeCodeForTokenAsync(_account.CredentialKey, code, RedirectUri, CancellationToken.None);
            _drive = null;
        }

        /// <summary>
        /// Online revocation is best effort; its failure is only logged, and the local token folder
        /// is deleted anyway, so a later CreateCredentialAsync finds no token.
        /// </summary>
        public async Task RevokeAccessAsync()
        {
            try
            {
                var credential = await _sessionFactory.CreateCredentialAsync(_account);
                await credential.RevokeTokenAsync(CancellationToken.None);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Google token of account {AccountId} could not be revoked online; removing it locally.", _account.AccountId);
            }

            _drive = null;
            // GetTokenDirectory throws if the account has no token folder name or credential key;
            // it runs outside the try, so that exception reaches the caller.
            var tokenDirectory = new DirectoryInfo(_sessionFactory.GetTokenDirectory(_account));
            if (tokenDirectory.Exists)
                tokenDirectory.Delete(true);
        }

        public async Task<CloudFolder> GetRootFolderAsync()
        {
            // The empty RelativePath makes CombinePath give direct children their bare names.
            return new CloudFolder { Id = await GetManagedRootIdAsync(), Name = ManagedRootFolderName, RelativePath = string.Empty };
        }

        public async Task<List<CloudFolder>> ListFoldersAsync(string parentId)
        {
            // A blank parentId means the managed root.
            var parent = string.IsNullOrWhiteSpace(parentId) ? await GetManagedRootIdAsync() : parentId;
            // The parent's path is resolved once and then prefixed to each child's name, e.g.
            // parent "Photos" and child "Raw" give "Photos\Raw".
            var parentPath = await GetFolderPathAsync(parent);
            // Only folders that are not in the trash are listed, in order of creation.
            var children = await ListChildrenAsync(parent, $"mimeType = '{FolderMimeType}'", "nextPageToken, files(id, name)");

            return children
                .Select(f => new CloudFolder { Id = f.Id, Name = f.Name, RelativePath = CombinePath(parentPath, f.Name) })
                .ToList();
        }

        /// <summary>
        /// The trimmed name is created without checking for an existing sibling of that name;
        /// EnsureFolderPathAsync is the call that reuses existing folders.
        /// </summary>
        public async Task<string> CreateFolderAsync(string folderName, string? parentFolderId = null)
        {
            if (string.IsNullOrWhiteSpace(folderName))
                throw new ArgumentException("Folder name is required.", nameof(folderName));

            var parent = string.IsNullOrWhiteSpace(parentFolderId) ? await GetManagedRootIdAsync() : parentFolderId;
            return await CreateFolderInAsync(folderName.Trim(), parent);
        }

        public async Task<string> GetFolderNameByIdAsync(string folderId)
        {
            return (await GetFileAsync(folderId, "name")).Name;
        }

        /// <summary>
        /// Walks up through each item's first parent, prepending names, until it reaches the
        /// managed root, an item without parents (the Drive root) or 64 segments. Example: B inside
        /// A inside the managed root reads B, prepends "B", moves to A, prepends "A", then stops at
        /// the managed root and returns "A\B". For the managed root itself it returns an empty
        /// string.
        /// </summary>
        public async Task<string> GetFolderPathAsync(string folderId)
        {
            var managedRootId = await GetManagedRootIdAsync();
            var segments = new List<string>();
            var currentId = folderId;

            // The 64-segment cap bounds the number of requests when the chain reaches neither
            // stop.
            while (!string.IsNullOrWhiteSpace(currentId) && currentId != managedRootId && segments.Count < 64)
            {
                var folder = await GetFileAsync(currentId, "id, name, parents");
                if (folder.Parents == null || folder.Parents.Count == 0)
                    break; // the Drive root itself has no parents and is not part of the path

                segments.Insert(0, folder.Name);
                currentId = folder.Parents[0];
            }

            return string.Join("\\", segments);
        }

        public async Task DeleteFolderAsync(string folderId)
        {
            var drive = await GetDriveAsync();
            // Drive v3 files.delete removes the item permanently rather than moving it to the
            // trash.
            await drive.Files.Delete(folderId).ExecuteAsync();
        }

        /// <summary>
        /// Returns true only for an existing, untrashed folder. A different MIME type, a 404 or any
        /// other error, which is logged, all give false.
        /// </summary>
        public async Task<bool> FolderExistsAsync(string folderId)
        {
            try
            {
                var folder = await GetFileAsync(folderId, "id, mimeType, trashed");
                return folder.MimeType == FolderMimeType && folder.Trashed != true;
            }
            catch (GoogleApiException ex) when (ex.HttpStatusCode == HttpStatusCode.NotFound)
            {
                return false;
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Could not check Google Drive folder {FolderId}.", folderId);
                return false;
            }
        }

        /// <summary>
        /// Starts at rootFolderId or the managed root and, for each segment, reuses a child folder
        /// of that name or creates one. Example: "A/B\C" ensures A, then B, then C and returns C's
        /// id. A blank path returns the start id unchanged. On any error it logs and returns an
        /// empty string instead of throwing, so callers must check the result.
        /// </summary>
        public async Task<string> EnsureFolderPathAsync(string relativePath, string? rootFolderId = null)
        {
            try
            {
                var currentId = string.IsNullOrWhiteSpace(rootFolderId) ? await GetManagedRootIdAsync() : rootFolderId;

                foreach (var segment in SplitPath(relativePath))
                {
                    // When several folders share the name, the oldest is reused, because
                    // ListChildrenAsync orders by creation time.
                    currentId = await FindChildFolderIdAsync(currentId, segment) ?? await CreateFolderInAsync(segment, currentId);
                }

                return currentId;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Could not ensure Google Drive folder path '{RelativePath}'.", relativePath);
                return string.Empty;
            }
        }

        public async Task UploadFileAsync(
            string filePath,
            string folderId,
            IProgress<CloudUploadProgress>? progress = null,
            CancellationToken cancellationToken = default)
        {
            var drive = await GetDriveAsync(cancellationToken);
            var fileInfo = new FileInfo(filePath);
            // The size is read once, before the upload, and used as the total in every progress
            // report.
            var totalBytes = fileInfo.Length;

            // FileShare.Read allows other readers to open the file while it is uploaded.
            await using var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 81920, useAsync: true);
            // The Drive file takes the local file name; existing files are not checked, so a
            // repeated upload adds another file.
            var metadata = new DriveFile { Name = fileInfo.Name, Parents = new List<string> { folderId } };
            var request = drive.Files.Create(metadata, stream, "application/octet-stream");
            request.Fields = "id";
            // Only the Uploading status is forwarded here; the final report with the done flag is
            // sent below after success.
            request.ProgressChanged += p =>
            {
                if (p.Status == UploadStatus.Uploading)
                    progress?.Report(new CloudUploadProgress(filePath, totalBytes, p.BytesSent, false));
            };

            // UploadAsync reports failure through the returned status rather than by throwing. The
            // token check right after makes cancellation surface as OperationCanceledException
            // instead of an upload error.
            var result = await request.UploadAsync(cancellationToken);
            cancellationToken.ThrowIfCancellationRequested();

            if (result.Status != UploadStatus.Completed)
                throw result.Exception ?? new IOException($"Upload of '{fileInfo.Name}' to Google Drive did not complete.");

            progress?.Report(new CloudUploadProgress(filePath, totalBytes, totalBytes, true));
        }

        /// <summary>
        /// Deletes direct children of folderId whose names start with the run-name timestamp prefix
        /// and that were created before now minus retentionDays. Example: with 30 days, a run
        /// folder created 31 days ago is deleted and one created 29 days ago is skipped. Zero or
        /// fewer days returns an empty result at once. A listing failure records one failure and
        /// stops; each failed delete is recorded and the loop goes on.
        /// </summary>
        public async Task<RetentionExecutionResult> EnforceRetentionAsync(string folderId, int retentionDays)
        {
            var result = new RetentionExecutionResult(retentionDays);
            if (retentionDays <= 0)
                return result;

            var cutoff = DateTimeOffset.UtcNow.AddDays(-retentionDays);
            IList<DriveFile> children;

            try
            {
                children = await ListChildrenAsync(folderId, null, "nextPageToken, files(id, name, createdTime)");
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Retention could not list Google Drive folder {FolderId}.", folderId);
                result.RecordFailed($"Could not list the backup folder: {ex.Message}");
                return result;
            }

            var drive = await GetDriveAsync();
            foreach (var item in children)
            {
                result.RecordScanned();

                // Age comes from Drive's createdTime, not from the date in the name; an item
                // created exactly at the cutoff is kept, and items without a creation time are
                // skipped.
                if (!RunNamePattern.IsMatch(item.Name ?? string.Empty) || item.CreatedTimeDateTimeOffset == null
                    || item.CreatedTimeDateTimeOffset >= cutoff)
                {
                    result.RecordSkipped();
                    continue;
                }

                try
                {
                    await drive.Files.Delete(item.Id).ExecuteAsync();
                    result.RecordDeleted($"Deleted old backup '{item.Name}' ({item.CreatedTimeDateTimeOffset:yyyy-MM-dd}).");
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "Retention could not delete Google Drive item {ItemId}.", item.Id);
                    result.RecordFailed($"Could not delete old backup '{item.Name}': {ex.Message}");
                }
            }

            return result;
        }

        private async Task<DriveService> GetDriveAsync(CancellationToken cancellationToken = default)
        {
            // The first call builds the client through the session factory, which loads and if
            // needed refreshes the stored token.
            return _drive ??= await _sessionFactory.CreateDriveServiceAsync(_account, cancellationToken);
        }

        private async Task<string> GetManagedRootIdAsync()
        {
            // Searches the Drive root alias "root" for the managed folder and creates it when none
            // exists; the resulting id is cached.
            return _managedRootId ??= await FindChildFolderIdAsync("root", ManagedRootFolderName)
                ?? await CreateFolderInAsync(ManagedRootFolderName, "root");
        }

        /// <summary>
        /// Only the requested fields are returned; every other property of the result stays null.
        /// </summary>
        private async Task<DriveFile> GetFileAsync(string fileId, string fields)
        {
            var drive = await GetDriveAsync();
            var request = drive.Files.Get(fileId);
            request.Fields = fields;
            return await request.ExecuteAsync();
        }

        /// <summary>
        /// Creates a single folder under parentId and requests only its new id in the response.
        /// </summary>
        private async Task<string> CreateFolderInAsync(string folderName, string parentId)
        {
            var drive = await GetDriveAsync();
            var request = drive.Files.Create(new DriveFile
            {
                Name = folderName,
                MimeType = FolderMimeType,
                Parents = new List<string> { parentId }
            });
            request.Fields = "id";
            return (await request.ExecuteAsync()).Id;
        }

        private async Task<string?> FindChildFolderIdAsync(string parentId, string folderName)
        {
            // The name is escaped before it goes into the query; the oldest match's id is
            // returned, or null when there is none.
            var matches = await ListChildrenAsync(parentId, $"mimeType = '{FolderMimeType}' and name = '{EscapeQuery(folderName)}'", "nextPageToken, files(id)");
            return matches.FirstOrDefault()?.Id;
        }

        /// <summary>
        /// Requests pages of 100 ordered by creation time, excluding trashed items, and follows
        /// nextPageToken until it is empty. The fields mask must include nextPageToken or only the
        /// first page is read; every caller here includes it.
        /// </summary>
        private async Task<IList<DriveFile>> ListChildrenAsync(string parentId, string? condition, string fields)
        {
            var drive = await GetDriveAsync();
            var items = new List<DriveFile>();
            string? pageToken = null;

            do
            {
                var request = drive.Files.List();
                request.Q = $"'{EscapeQuery(parentId)}' in parents and trashed = false" + (condition == null ? string.Empty : " and " + condition);
                request.Spaces = "drive";
                request.Fields = fields;
                request.OrderBy = "createdTime";
                request.PageSize = 100;
                request.PageToken = pageToken;

                var page = await request.ExecuteAsync();
                // A page with no file list adds nothing.
                items.AddRange(page.Files ?? new List<DriveFile>());
                pageToken = page.NextPageToken;
            }
            while (!string.IsNullOrEmpty(pageToken));

            return items;
        }

        /// <summary>
        /// Backslashes are doubled before quotes are escaped so the backslash added for a quote is
        /// not doubled again; e.g. O'Brien becomes O\'Brien.
        /// </summary>
        private static string EscapeQuery(string value) => value.Replace("\\", "\\\\").Replace("'", "\\'");

        /// <summary>
        /// Splits on either slash, trims parts and drops empty ones, so " A//B \" gives A and B;
        /// null counts as an empty path.
        /// </summary>
        private static IEnumerable<string> SplitPath(string relativePath) =>
            (relativePath ?? string.Empty).Split(new[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);

        /// <summary>
        /// Joins with a backslash; an empty parent path gives just the name.
        /// </summary>
        private static string CombinePath(string parentPath, string name) =>
            string.IsNullOrEmpty(parentPath) ? name : parentPath + "\\" + name;
    }
}
