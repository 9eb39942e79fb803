/*
 * Takes a staged run either to a local or UNC folder or to a cloud account. Both paths report
 * through a BackupProgressOrchestrator, repeat failing steps through TransferRetryPolicy, and
 * finish by applying retention. Each returns the retention result, or null when RetentionDays is
 * zero or less. The local path resolves the folder, opens a credentialed network connection when
 * asked, copies the ZIP or the folder tree, and deletes the target if the copy fails. The local
 * retention then removes this job's expired entries, found by parsing their names. The cloud path
 * uploads the renamed ZIP, or rebuilds the folder tree under a new run folder, then leaves
 * retention to the provider.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using ElbeVex.Core;
using Microsoft.Extensions.Logging;

namespace ElbeVex.Service
{
    /// <summary>
    /// Moves a staged backup (the ZIP, or the Data folder when not compressing) to its destination
    /// and then applies the job's retention there.
    /// </summary>
    public class BackupTransferService
    {
        // Destination names are "{yyyy-MM-dd_HH-mm-ss}_{job name}" (+ ".zip"), built by the engine.
        private const string RunTimestampFormat = "yyyy-MM-dd_HH-mm-ss";

        private readonly ILogger<BackupTransferService> _logger;
        /// <summary>
        /// Builds a cloud service from the job's provider type and cloud account id.
        /// </summary>
        private readonly Func<ProviderType, string, ICloudStorageService> _serviceFactory;
        private readonly StagingService _stagingService;
        private readonly TransferRetryPolicy _retryPolicy;

        public BackupTransferService(
            ILogger<BackupTransferService> logger,
            Func<ProviderType, string, ICloudStorageService> serviceFactory,
            StagingService stagingService,
            TransferRetryPolicy retryPolicy)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _serviceFactory = serviceFactory ?? throw new ArgumentNullException(nameof(serviceFactory));
            _stagingService = stagingService ?? throw new ArgumentNullException(nameof(stagingService));
            _retryPolicy = retryPolicy ?? throw new ArgumentNullException(nameof(retryPolicy));
        }

        public async Task<RetentionExecutionResult?> ExecuteLocalTransferAsync(
            BackupJob job,
            string dataPath,
            string destinationRunFolderName,
            string destinationZipFileName,
            string zipFilePath,
            long sourceSizeBytes,
            BackupProgressOrchestrator progress,
            CancellationToken cancellationToken)
        {
            // A failed resolution ends the run with the resolver's message and the configured
            // path.
            var resolution = LocalDestinationResolver.Resolve(job);
            if (!resolution.Success)
                throw new DirectoryNotFoundException($"{resolution.Message} ({job.LocalFolderPath})");

            var destinationRoot = resolution.ResolvedPath;
            _logger.LogInformation("Local destination for job {JobId}: {Path} ({Mode})", job.JobId, destinationRoot, resolution.ResolutionMode);

            // The connection is opened only for a UNC path with credentials turned on. The using
            // declaration keeps it open until the method returns, so it also covers retention.
            using var networkScope = NetworkConnectionScope.IsUnc(destinationRoot) && job.UseNetworkCredentials
                ? new NetworkConnectionScope(
                    destinationRoot,
                    enableCredentials: true,
                    username: job.NetworkUsername,
                    password: MachineSecretProtector.UnprotectFromBase64(job.NetworkPasswordEncrypted),
                    domain: job.NetworkDomain)
                : null;

            var isZip = job.CompressionMode == BackupCompressionMode.Zip;
            var entryName = isZip ? destinationZipFileName : destinationRunFolderName;
            var target = Path.Combine(destinationRoot, entryName);
            // The ZIP's size on disk is the byte total for an archive; a folder copy counts
            // against the source size.
            var totalBytes = isZip ? new FileInfo(zipFilePath).Length : sourceSizeBytes;
            var aggregator = new FileTransferProgressAggregator(
                totalBytes,
                snapshot => progress.ReportTransferProgress(
                    snapshot.TransferredBytes,
                    snapshot.TotalBytes,
                    snapshot.CurrentItem,
                    sourceSizeBytes,
                    snapshot.ThroughputBytesPerSecond,
                    snapshot.EstimatedSecondsRemaining,
                    "Copying backup to destination",
                    snapshot.AppendToLiveLog));

            try
            {
                // Each attempt recreates the destination root and copies again from the start.
                await _retryPolicy.ExecuteAsync(
                    async () =>
                    {
                        Directory.CreateDirectory(destinationRoot);
                        if (isZip)
                        {
                            await _stagingService.CopyFileAsync(zipFilePath, target, aggregator, cancellationToken);
                            return;
                        }

                        var copyResult = await _stagingService.CopyDirectoryAsync(dataPath, target, aggregator, cancellationToken);
                        // A partly failed folder copy becomes an IOException. The retry policy
                        // then tries again, and a final failure removes the partial folder. The
                        // message carries the failure count and the first failing path.
                        if (copyResult.FailedFiles.Count > 0)
                        {
                            var first = copyResult.FailedFiles[0];
                            throw new IOException(
                                $"{copyResult.FailedFiles.Count} file(s) could not be copied to the destination. {first.SourcePath}: {first.ErrorMessage}");
                        }
                    },
                    cancellationToken,
                    "Local copy",
                    (ex, attempt, maxAttempts) => progress.ReportTransferRetry(
                        $"Retrying copy to destination (attempt {attempt + 1} of {maxAttempts}): {ex.Message}", totalBytes, sourceSizeBytes));
            }
            catch
            {
                // Leave no half-written backup at the destination.
                TryDeletePartialEntry(target);
                // Every exception, cancellation included, removes the target before it is
                // rethrown.
                throw;
            }

            // Retention runs only after a successful copy.
            return ApplyLocalRetention(job, destinationRoot, destinationRunFolderName, entryName);
        }

        public async Task<RetentionExecutionResult?> ExecuteCloudTransferAsync(
            BackupJob job,
            string dataPath,
            string destinationRunFolderName,
            string destinationZipFileName,
            string zipFilePath,
            long sourceSizeBytes,
            BackupProgressOrchestrator progress,
            CancellationToken cancellationToken)
        {
            var cloud = _serviceFactory(job.ProviderType, job.CloudAccountId);
            var isZip = job.CompressionMode == BackupCompressionMode.Zip;
            // Retry messages pass 0 as the byte total.
            void OnRetry(Exception ex, int attempt, int maxAttempts) => progress.ReportTransferRetry(
                $"Retrying upload (attempt {attempt + 1} of {maxAttempts}): {ex.Message}", 0, sourceSizeBytes);

            if (isZip)
            {
                // Providers upload under the local file name, so the archive takes the destination name first.
                var uploadPath = Path.Combine(Path.GetDirectoryName(zipFilePath) ?? string.Empty, destinationZipFileName);
                // overwrite replaces any file of that name in the staging folder; after the move
                // zipFilePath no longer exists.
                File.Move(zipFilePath, uploadPath, overwrite: true);
                var reporter = CreateCloudReporter(new FileInfo(uploadPath).Length, sourceSizeBytes, progress);
                await _retryPolicy.ExecuteCloudAsync(
                    () => cloud.UploadFileAsync(uploadPath, job.DestinationFolderId, reporter.CreateFileProgress(uploadPath), cancellationToken),
                    cancellationToken,
                    "Upload archive",
                    OnRetry);
            }
            else
            {
                // The file list is taken once, before any upload starts.
                var files = Directory.GetFiles(dataPath, "*", SearchOption.AllDirectories);
                var reporter = CreateCloudReporter(sourceSizeBytes, sourceSizeBytes, progress);
                var runFolderId = await _retryPolicy.ExecuteCloudAsync(
                    () => cloud.CreateFolderAsync(destinationRunFolderName, job.DestinationFolderId),
                    cancellationToken,
                    "Create run folder",
                    OnRetry);
                // Maps a relative directory to its cloud folder id, without regard to case. The
                // empty key stands for the Data root, so files directly in it go to the run
                // folder.
                var folderIds = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { [string.Empty] = runFolderId };

                foreach (var file in files)
                {
                    cancellationToken.ThrowIfCancellationRequested();
                    // For example, Data\a\b\x.txt gives the relative directory "a\b", and a file
                    // at the root gives "". Separators become backslashes before the cache lookup.
                    var relativeDirectory = (Path.GetDirectoryName(Path.GetRelativePath(dataPath, file)) ?? string.Empty)
                        .Replace(Path.DirectorySeparatorChar, '\\');
                    if (!folderIds.TryGetValue(relativeDirectory, out var folderId))
                    {
                        // A blank id is turned into an IOException so the retry policy tries
                        // again. The id is cached, so each directory is created only once.
                        folderId = await _retryPolicy.ExecuteCloudAsync(
                            async () =>
                            {
                                var id = await cloud.EnsureFolderPathAsync(relativeDirectory, runFolderId);
                                return string.IsNullOrWhiteSpace(id)
                                    ? throw new IOException($"Cloud folder '{relativeDirectory}' could not be created.")
                                    : id;
                            },
                            cancellationToken,
                            "Create folder",
                            OnRetry);
                        folderIds[relativeDirectory] = folderId;
                    }

                    await _retryPolicy.ExecuteCloudAsync(
                        () => cloud.UploadFileAsync(file, folderId, reporter.CreateFileProgress(file), cancellationToken),
                        cancellationToken,
                        "Upload file",
                        OnRetry);
                }

                // Empty folders hold no file to create them: the run folder keeps the tree a local copy would.
                foreach (var directory in Directory.GetDirectories(dataPath, "*", SearchOption.AllDirectories).Where(d => !Directory.EnumerateFileSystemEntries(d).Any()))
                    await _retryPolicy.ExecuteCloudAsync(
                        () => cloud.EnsureFolderPathAsync(Path.GetRelativePath(dataPath, directory).Replace(Path.DirectorySeparatorChar, '\\'), runFolderId),
                        cancellationToken,
                        "Create folder",
                        OnRetry);
            }

            if (job.RetentionDays <= 0)
                return null;

            try
            {
                // Retention is retried without a progress callback, so its retries show no
                // message.
                return await _retryPolicy.ExecuteCloudAsync(
                    () => cloud.EnforceRetentionAsync(job.DestinationFolderId, job.RetentionDays),
                    cancellationToken,
                    "Retention");
            }
            catch (OperationCanceledException)
            {
                // Cancellation stops the run instead of being recorded as a retention failure.
                throw;
            }
            catch (Exception ex)
            {
                // The backup itself is already uploaded; a retention problem is reported, not fatal.
                _logger.LogWarning(ex, "Cloud retention failed for job {JobId}.", job.JobId);
                var result = new RetentionExecutionResult(job.RetentionDays);
                // The inner exception's message is preferred, since the retry policy may wrap the
                // provider's error.
                result.RecordFailed("Retention cleanup failed: " + (ex.InnerException ?? ex).Message);
                return result;
            }
        }

        private static CloudTransferProgressReporter CreateCloudReporter(long totalBytes, long sourceSizeBytes, BackupProgressOrchestrator progress)
        {
            // Each snapshot's status message passes through, and a blank one becomes the default
            // transfer text.
            return new CloudTransferProgressReporter(
                totalBytes,
                snapshot => progress.ReportTransferProgress(
                    snapshot.UploadedBytes,
                    snapshot.TotalBytes,
                    snapshot.CurrentItem,
                    sourceSizeBytes,
                    snapshot.ThroughputBytesPerSecond,
                    snapshot.EstimatedSecondsRemaining,
                    snapshot.StatusMessage),
                useRollingTelemetry: true);
        }

        /// <summary>
        /// Deletes this job's earlier runs (folders and ZIPs with its name suffix) older than
        /// RetentionDays; other jobs' backups in the same folder are not touched.
        /// </summary>
        private RetentionExecutionResult? ApplyLocalRetention(BackupJob job, string destinationRoot, string currentRunFolderName, string currentEntryName)
        {
            if (job.RetentionDays <= 0)
                return null;

            var result = new RetentionExecutionResult(job.RetentionDays);
            // The timestamp is 19 characters, and the underscore after it makes the prefix 20.
            var prefixLength = RunTimestampFormat.Length + 1;
            // For example, a current name of the 19-character timestamp followed by "_Docs" gives
            // the suffix "Docs". A name of 20 characters or fewer gives an empty suffix.
            var jobSuffix = currentRunFolderName.Length > prefixLength ? currentRunFolderName.Substring(prefixLength) : string.Empty;
            // Cutoff and parsed timestamps are both local time with no zone. With RetentionDays 7,
            // entries stamped more than 7 days before now expire.
            var cutoff = DateTime.Now.AddDays(-job.RetentionDays);

            try
            {
                foreach (var entry in new DirectoryInfo(destinationRoot).EnumerateFileSystemInfos())
                {
                    // A file that is not a .zip gets an empty name, so the length check below
                    // skips it.
                    var name = entry is DirectoryInfo
                        ? entry.Name
                        : entry.Name.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) ? Path.GetFileNameWithoutExtension(entry.Name) : string.Empty;
                    // Keeps only names with an underscore at index 19, a suffix equal to this
                    // job's suffix ignoring case, and a timestamp that parses exactly. Every other
                    // entry belongs elsewhere and is left alone.
                    if (name.Length <= prefixLength || name[prefixLength - 1] != '_' ||
                        !string.Equals(name.Substring(prefixLength), jobSuffix, StringComparison.OrdinalIgnoreCase) ||
                        !DateTime.TryParseExact(name.Substring(0, RunTimestampFormat.Length), RunTimestampFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out var createdAt))
                    {
                        continue;
                    }

                    // Only this job's runs are counted as scanned.
                    result.RecordScanned();
                    // The run just written is spared even if its stamp is older than the cutoff.
                    if (createdAt >= cutoff || string.Equals(entry.Name, currentEntryName, StringComparison.OrdinalIgnoreCase))
                    {
                        result.RecordSkipped();
                        continue;
                    }

                    try
                    {
                        if (entry is DirectoryInfo directory)
                            directory.Delete(recursive: true);
                        else
                            entry.Delete();
                        result.RecordDeleted($"Deleted expired backup {entry.Name}");
                    }
                    catch (Exception ex)
                    {
                        // A failed delete is recorded and the scan moves on to the next entry.
                        result.RecordFailed($"Could not delete expired backup {entry.Name}: {ex.Message}");
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure while enumerating the folder ends the scan. Deletions made before it
                // stay counted in the result.
                result.RecordFailed("Retention scan failed: " + ex.Message);
            }

            return result;
        }

        private void TryDeletePartialEntry(string path)
        {
            try
            {
                // The directory test comes first because a copied folder and a ZIP share this path
                // slot. Errors are only logged, so the exception being rethrown by the caller is
                // the one that surfaces.
                if (Directory.Exists(path))
                    Directory.Delete(path, recursive: true);
                else if (File.Exists(path))
                    File.Delete(path);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Could not remove the incomplete backup {Path}.", path);
            }
        }
    }
}
