/*
 * Runs one backup job from start to finish. It finds the job, then checks the archive password,
 * the license and the destination before it touches any files. It stages every source into a
 * per-run folder, reading local volumes through VSS snapshots and UNC shares through credential
 * scopes, and can zip the staged data before handing it to the transfer service. Every outcome
 * goes to three places: the caller's status callback, the progress orchestrator and the completion
 * signal. Most failures also send a diagnostic email. Once staging begins, the finally block
 * passes the run's cleanup context back to the cleanup service.
 */
using ElbeVex.Core;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Versioning;
using System.Threading;
using System.Threading.Tasks;

namespace ElbeVex.Service
{
    /// <summary>
    /// Marks the engine as Windows-only for the platform analyzer, since it relies on VSS
    /// snapshots, drive-letter roots and UNC share scopes.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public class BackupExecutionEngine
    {
        private readonly ILogger<BackupExecutionEngine> _logger;
        /// <summary>
        /// Builds a cloud storage client from a provider type and a linked cloud account id. It is
        /// called only for jobs whose provider is not LocalNetwork, after the account id has been
        /// checked as non-blank.
        /// </summary>
        private readonly Func<ProviderType, string, ICloudStorageService> _serviceFactory;
        private readonly JobRepository _repository;
        private readonly LicenseService _licenseService;
        private readonly StagingService _stagingService;
        private readonly VssSnapshotService _vssSnapshotService;
        /// <summary>
        /// Supplies StagingRoot, under which each run gets its own folder, and creates the per-run
        /// cleanup context. That context records the snapshots and links to remove when the run
        /// ends.
        /// </summary>
        private readonly StagingCleanupService _stagingCleanupService;
        private readonly CompressionService _compressionService;
        private readonly BackupTransferService _transferService;

        /// <summary>
        /// Every dependency is required, and a null argument throws ArgumentNullException at
        /// construction rather than failing later in the middle of a run.
        /// </summary>
        public BackupExecutionEngine(
            ILogger<BackupExecutionEngine> logger,
            Func<ProviderType, string, ICloudStorageService> serviceFactory,
            JobRepository repository,
            LicenseService licenseService,
            StagingService stagingService,
            VssSnapshotService vssSnapshotService,
            StagingCleanupService stagingCleanupService,
            CompressionService compressionService,
            BackupTransferService transferService)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _serviceFactory = serviceFactory ?? throw new ArgumentNullException(nameof(serviceFactory));
            _repository = repository ?? throw new ArgumentNullException(nameof(repository));
            _licenseService = licenseService ?? throw new ArgumentNullException(nameof(licenseService));
            _stagingService = stagingService ?? throw new ArgumentNullException(nameof(stagingService));
            _vssSnapshotService = vssSnapshotService ?? throw new ArgumentNullException(nameof(vssSnapshotService));
            _stagingCleanupService = stagingCleanupService ?? throw new ArgumentNullException(nameof(stagingCleanupService));
            _compressionService = compressionService ?? throw new ArgumentNullException(nameof(compressionService));
            _transferService = transferService ?? throw new ArgumentNullException(nameof(transferService));
        }

        /// <summary>
        /// The signalCompletion arguments are job name, job id, success, transfer size, source
        /// size, message and a cancelled flag; the cancelled flag is true only on cancellation
        /// paths. In updateJobStatus calls, the bool is true for Failed and License Expired and
        /// false for Deferred, Cancelled and progress updates. The two trailing ints carry a
        /// percentage and a file count, and -1 appears in many calls in place of a value.
        /// </summary>
        public async Task ExecuteJobById(
            string jobId,
            string? sourcePathOverride,
            bool enableBackupEncryption,
            BackupEncryptionMode archiveEncryptionMode,
            string archivePassword,
            Action<JobProgressEvent>? publishProgress,
            Func<string, Guid, bool, long, long, string?, bool, Task> signalCompletion,
            Action<string, string?, DateTime?, string?, bool, double, int>? updateJobStatus,
            CancellationToken cancellationToken)
        {
            // The whole job list is loaded, and the id is matched as a trimmed, case-insensitive
            // string against each job's Guid text. An unknown id returns without calling any
            // callback, so the caller gets neither a status update nor a completion signal.
            var allJobs = _repository.LoadJobs();
            var job = allJobs.FirstOrDefault(j => j.JobId.ToString().Equals(jobId.Trim(), StringComparison.OrdinalIgnoreCase));
            if (job == null) return;

            // Captured before any checks so the diagnostic report can show when the run began,
            // even if it fails during preflight.
            var jobStartedAt = DateTime.Now;
            // Encryption is honoured only for Zip jobs with the Aes256Zip mode. For any other
            // compression mode the encryption flag and password have no effect on the run.
            var effectiveZipMode = job.CompressionMode == BackupCompressionMode.Zip;
            var useEncryptedZip = effectiveZipMode &&
                                  enableBackupEncryption &&
                                  archiveEncryptionMode == BackupEncryptionMode.Aes256Zip;
            // Created before the first check so that preflight failures can still send a terminal
            // progress event for this job id.
            var progressOrchestrator = new BackupProgressOrchestrator(job.JobId, publishProgress);

            // This check runs before any license or network work, so a missing password fails at
            // once. The status reports 0 percent and 0 files.
            if (useEncryptedZip && string.IsNullOrWhiteSpace(archivePassword))
            {
                updateJobStatus?.Invoke(jobId, "Failed", null, "Encrypted backup could not start because the archive password was not provided by the application.", true, 0, 0);
                progressOrchestrator.ReportTerminal("Failed", "Encrypted backup could not start because the archive password was not provided by the application.", 0, 0);
                await NotifySupportOfBackupFailureAsync(job, jobStartedAt, "Encrypted backup could not start because the archive password was not provided by the application.");
                await signalCompletion.Invoke(job.Name, job.JobId, false, 0, 0, "Encrypted backup could not start because the archive password was not provided by the application.", false);
                return;
            }

            // A cancellation thrown here has no surrounding catch and leaves the method as an
            // exception. Only the cloud readiness wait and the main try block below turn
            // cancellation into a Cancelled status.
            cancellationToken.ThrowIfCancellationRequested();
            var licenseStatus = await _licenseService.ValidateLicenseForBackupAsync(cancellationToken);

            // An unreachable license server does not block the run if a usable offline entitlement
            // is cached. Without one, the job is Deferred, not Failed, and no support email is
            // sent because the cause is connectivity.
            if (licenseStatus == BackupLicenseValidationStatus.ValidationUnavailable)
            {
                if (_licenseService.HasUsableOfflineEntitlementForBackup())
                {
                    _logger.LogInformation(
                        "License server unavailable; continuing job {JobId} using cached local entitlement. Provider={ProviderType}",
                        job.JobId,
                        job.ProviderType);
                }
                else
                {
                    updateJobStatus?.Invoke(
                        jobId,
                        "Deferred",
                        null,
                        "Internet connection is unavailable, so the license could not be verified right now. Connect to the internet and run the backup again.",
                        false,
                        0,
                        -1);
                    progressOrchestrator.ReportTerminal(
                        "Deferred",
                        "Internet connection is unavailable, so the license could not be verified right now. Connect to the internet and run the backup again.",
                        0,
                        0);
                    await signalCompletion.Invoke(
                        job.Name, job.JobId, false, 0, 0,
                        "Internet connection is unavailable, so the license could not be verified right now. Connect to the internet and run the backup again.",
                        false);
                    return;
                }
            }

            // An invalid or expired license ends the run with a support email. Any other
            // validation result falls through, and the backup continues.
            if (licenseStatus == BackupLicenseValidationStatus.InvalidOrExpired)
            {
                updateJobStatus?.Invoke(jobId, "License Expired", null, "Please activate or start a trial to continue.", true, -1, -1);
                progressOrchestrator.ReportTerminal("License", "License expired", 0, 0);
                await NotifySupportOfBackupFailureAsync(job, jobStartedAt, "License Expired");
                await signalCompletion.Invoke(job.Name, job.JobId, false, 0, 0, "License Expired", false);
                return;
            }

            // The session logger lives until the method returns, so the finally block's staging
            // cleanup runs before the logger is disposed.
            using var sessionLogger = new JobSessionLogger(job.Name);
            sessionLogger.SetCompressionMode(job.CompressionMode == BackupCompressionMode.Zip);

            // Stays null for LocalNetwork jobs; for cloud jobs it is assigned from the factory
            // once the account id is known.
            ICloudStorageService? cloud = null;
            // The local or NAS destination needs only a configured folder path at this stage;
            // whether the folder is reachable is not tested until the transfer.
            if (job.ProviderType == ProviderType.LocalNetwork)
            {
                if (string.IsNullOrWhiteSpace(job.LocalFolderPath))
                {
                    sessionLogger.LogStep("FAILED_PREFLIGHT");
                    sessionLogger.LogGeneralFailure("Local destination folder path is not configured.");
                    sessionLogger.SetStatus("FAILED");
                    updateJobStatus?.Invoke(jobId, "Failed", null, "Local destination folder path is not configured.", true, 0, 0);
                    progressOrchestrator.ReportTerminal("Failed", "Local destination folder path is not configured.", 0, 0);
                    await NotifySupportOfBackupFailureAsync(job, jobStartedAt, "Local destination folder path is not configured.", logExcerpt: sessionLogger.GetRecentExcerpt(maxLines: 30));
                    await signalCompletion.Invoke(job.Name, job.JobId, false, 0, 0, "Local destination folder path is not configured.", false);
                    return;
                }

                // Credentials are required only when the destination is a UNC path and the job
                // opts in. The check looks only for a non-blank username and a non-blank stored
                // password; the password is not decrypted here.
                var isUncDestination = NetworkConnectionScope.IsUnc(job.LocalFolderPath);
                if (isUncDestination && job.UseNetworkCredentials)
                {
                    if (string.IsNullOrWhiteSpace(job.NetworkUsername))
                    {
                        sessionLogger.LogStep("FAILED_PREFLIGHT");
                        sessionLogger.LogGeneralFailure("NAS destination credentials are incomplete. Username is required when 'Use NAS Credentials' is enabled.");
                        sessionLogger.SetStatus("FAILED");
                        updateJobStatus?.Invoke(jobId, "Failed", null, "NAS destination credentials are incomplete. Username is required when 'Use NAS Credentials' is enabled.", true, 0, 0);
                        progressOrchestrator.ReportTerminal("Failed", "NAS destination credentials are incomplete. Username is required when 'Use NAS Credentials' is enabled.", 0, 0);
                        await NotifySupportOfBackupFailureAsync(job, jobStartedAt, "NAS destination credentials are incomplete. Username is required when 'Use NAS Credentials' is enabled.", logExcerpt: sessionLogger.GetRecentExcerpt(maxLines: 30));
                        await signalCompletion.Invoke(job.Name, job.JobId, false, 0, 0, "NAS destination credentials are incomplete. Username is required when 'Use NAS Credentials' is enabled.", false);
                        return;
                    }

                    if (string.IsNullOrWhiteSpace(job.NetworkPasswordEncrypted))
                    {
                        sessionLogger.LogStep("FAILED_PREFLIGHT");
                        sessionLogger.LogGeneralFailure("NAS destination credentials are incomplete. Password is required when 'Use NAS Credentials' is enabled.");
                        sessionLogger.SetStatus("FAILED");
                        updateJobStatus?.Invoke(jobId, "Failed", null, "NAS destination credentials are incomplete. Password is required when 'Use NAS Credentials' is enabled.", true, 0, 0);
                        progressOrchestrator.ReportTerminal("Failed", "NAS destination credentials are incomplete. Password is required when 'Use NAS Credentials' is enabled.", 0, 0);
                        await NotifySupportOfBackupFailureAsync(job, jobStartedAt, "NAS destination credentials are incomplete. Password is required when 'Use NAS Credentials' is enabled.", logExcerpt: sessionLogger.GetRecentExcerpt(maxLines: 30));
                        await signalCompletion.Invoke(job.Name, job.JobId, false, 0, 0, "NAS destination credentials are incomplete. Password is required when 'Use NAS Credentials' is enabled.", false);
                        return;
                    }
                }
            }
            else
            {
                // A cloud job without a linked account id fails before the factory is called, so
                // the factory is never asked for a client with a blank account.
                if (string.IsNullOrWhiteSpace(job.CloudAccountId))
                {
                    sessionLogger.LogStep("FAILED_PREFLIGHT");
                    sessionLogger.LogGeneralFailure("No linked cloud account selected for this backup job.");
                    sessionLogger.SetStatus("FAILED");
                    updateJobStatus?.Invoke(jobId, "Failed", null, "No linked cloud account selected for this backup job.", true, 0, 0);
                    progressOrchestrator.ReportTerminal("Failed", "No linked cloud account selected for this backup job.", 0, 0);
                    await NotifySupportOfBackupFailureAsync(job, jobStartedAt, "No linked cloud account selected for this backup job.", logExcerpt: sessionLogger.GetRecentExcerpt(maxLines: 30));
                    await signalCompletion.Invoke(job.Name, job.JobId, false, 0, 0, "No linked cloud account selected for this backup job.", false);
                    return;
                }

                cloud = _serviceFactory(job.ProviderType, job.CloudAccountId);
                CloudReadinessResult readiness;
                // Cancellation during the readiness retries is handled here, because this wait
                // happens before the main try block. It reports Cancelled with the cancelled flag
                // set and sends no support email.
                try
                {
                    readiness = await WaitForCloudReadinessAsync(cloud, job, cancellationToken);
                }
                catch (OperationCanceledException)
                {
                    sessionLogger.LogGeneralFailure("Cancelled by user.");
                    sessionLogger.SetStatus("CANCELLED");
                    updateJobStatus?.Invoke(jobId, "Cancelled", null, "Cancelled by user.", false, 0, -1);
                    progressOrchestrator.ReportTerminal("Cancelled", "Cancelled by user.", 0, 0);
                    await signalCompletion.Invoke(job.Name, job.JobId, false, 0, 0, "Cancelled by user.", true);
                    return;
                }

                // Authentication problems are treated as Failed, with a support email, because
                // re-running will not help. Every other readiness failure becomes Deferred without
                // an email, and the message tells the user the backup can be rerun.
                if (!readiness.IsReady)
                {
                    var isAuthFailure = readiness.FailureInfo.Category == BackupFailureCategory.AuthenticationRequired;
                    var terminalStatus = isAuthFailure ? "Failed" : "Deferred";
                    var terminalPhase = isAuthFailure ? "FAILED_PREFLIGHT" : "DEFERRED_PREFLIGHT";

                    sessionLogger.LogStep(terminalPhase);
                    sessionLogger.LogGeneralFailure(readiness.Message);
                    sessionLogger.SetStatus(terminalStatus.ToUpperInvariant());
                    updateJobStatus?.Invoke(jobId, terminalStatus, null, readiness.Message, isAuthFailure, 0, -1);
                    progressOrchestrator.ReportTerminal(terminalStatus, readiness.Message, 0, 0);
                    if (isAuthFailure)
                    {
                        await NotifySupportOfBackupFailureAsync(job, jobStartedAt, readiness.Message, readiness.Exception, sessionLogger.GetRecentExcerpt(maxLines: 30));
                    }
                    await signalCompletion.Invoke(job.Name, job.JobId, false, 0, 0, readiness.Message, false);
                    return;
                }

                // Jobs that store a destination path can recover. The cached folder id is trusted
                // only if it is non-blank, not ".", and still exists at the provider. Otherwise
                // the path is recreated or resolved with EnsureFolderPathAsync, and a blank result
                // is treated as failure.
                if (!string.IsNullOrWhiteSpace(job.DestinationFolderPath))
                {
                    var cachedFolderValid = !string.IsNullOrWhiteSpace(job.DestinationFolderId) && job.DestinationFolderId != "." && await cloud.FolderExistsAsync(job.DestinationFolderId);
                    if (!cachedFolderValid)
                    {
                        var repairedFolderId = await cloud.EnsureFolderPathAsync(job.DestinationFolderPath);
                        if (string.IsNullOrWhiteSpace(repairedFolderId))
                        {
                            sessionLogger.LogStep("FAILED_PREFLIGHT");
                            sessionLogger.LogGeneralFailure("Cloud destination folder could not be recreated automatically. Please reselect the destination folder.");
                            sessionLogger.SetStatus("FAILED");
                            updateJobStatus?.Invoke(jobId, "Failed", null, "Cloud destination folder could not be recreated automatically. Please reselect the destination folder.", true, 0, 0);
                            progressOrchestrator.ReportTerminal("Failed", "Cloud destination folder could not be recreated automatically. Please reselect the destination folder.", 0, 0);
                            await NotifySupportOfBackupFailureAsync(job, jobStartedAt, "Cloud destination folder could not be recreated automatically. Please reselect the destination folder.", logExcerpt: sessionLogger.GetRecentExcerpt(maxLines: 30));
                            await signalCompletion.Invoke(job.Name, job.JobId, false, 0, 0, "Cloud destination folder could not be recreated automatically. Please reselect the destination folder.", false);
                            return;
                        }

                        // The repaired id is set on the in-memory job, which is used for this
                        // run's transfer. It is also written through MutateJobs, matched by Guid,
                        // so later runs skip the repair. If the job has been removed from storage
                        // in the meantime, only the in-memory copy changes.
                        job.DestinationFolderId = repairedFolderId;
                        _repository.MutateJobs(jobs =>
                        {
                            var savedJob = jobs.FirstOrDefault(j => j.JobId == job.JobId);
                            if (savedJob != null) savedJob.DestinationFolderId = repairedFolderId;
                        });
                        _logger.LogInformation(
                            "Cloud destination self-healed for job {JobId} ({JobName}). New DestinationFolderId={DestinationFolderId}",
                            job.JobId,
                            job.Name,
                            repairedFolderId);
                    }
                }
                else if (string.IsNullOrWhiteSpace(job.DestinationFolderId) ||
                         job.DestinationFolderId == "." ||
                         !await cloud.FolderExistsAsync(job.DestinationFolderId))
                {
                    sessionLogger.LogStep("FAILED_PREFLIGHT");
                    sessionLogger.LogGeneralFailure("This cloud backup job uses an older destination format. Please reselect the cloud destination once to enable automatic recovery.");
                    sessionLogger.SetStatus("FAILED");
                    updateJobStatus?.Invoke(jobId, "Failed", null, "This cloud backup job uses an older destination format. Please reselect the cloud destination once to enable automatic recovery.", true, 0, 0);
                    progressOrchestrator.ReportTerminal("Failed", "This cloud backup job uses an older destination format. Please reselect the cloud destination once to enable automatic recovery.", 0, 0);
                    await NotifySupportOfBackupFailureAsync(job, jobStartedAt, "This cloud backup job uses an older destination format. Please reselect the cloud destination once to enable automatic recovery.", logExcerpt: sessionLogger.GetRecentExcerpt(maxLines: 30));
                    await signalCompletion.Invoke(job.Name, job.JobId, false, 0, 0, "This cloud backup job uses an older destination format. Please reselect the cloud destination once to enable automatic recovery.", false);
                    return;
                }
            }

            // The staging folder name combines the job Guid with a timestamp down to milliseconds.
            // The pattern looks like <jobId>_yyyy-MM-dd_HHmmss_fff, so two runs of the same job a
            // few milliseconds apart still get separate folders.
            var timestamp = DateTime.Now.ToString("yyyy-MM-dd_HHmmss_fff");
            var runFolderName = $"{job.JobId}_{timestamp}";

            var stagingPath = Path.Combine(_stagingCleanupService.StagingRoot, runFolderName);
            var dataPath = Path.Combine(stagingPath, "Data");
            var zipFilePath = Path.Combine(stagingPath, "Backup.zip");
            var cleanupContext = _stagingCleanupService.CreateRunContext(stagingPath);
            // The destination name comes from a separate DateTime.Now call at second resolution,
            // so it can differ slightly from the staging timestamp. The two names are never
            // compared.
            var destinationTimestamp = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss");
            // The job name is sanitized because it becomes a folder name and a .zip file name at
            // the destination; for example, "Q3: Sales." becomes "Q3_ Sales".
            var sanitizedJobName = SanitizePathSegment(job.Name);
            var destinationRunFolderName = destinationTimestamp + "_" + sanitizedJobName;
            var destinationZipFileName = destinationRunFolderName + ".zip";
            // These accumulators are declared outside the try block so the catch blocks can report
            // how far the run got.
            string? legacyVssLink = null;
            var vssBindings = new List<VssSourceBinding>();
            long finalTransferSize = 0;
            long sourceSizeAccumulated = 0;
            int failedFilesAccumulated = 0;
            RetentionExecutionResult? retentionResult = null;

            try
            {
                cancellationToken.ThrowIfCancellationRequested();
                updateJobStatus?.Invoke(jobId, "Preparing Files...", null, null, false, 5, -1);
                progressOrchestrator.ReportInitialization("Initializing staging area", 0);
                // A leftover folder with the same run name is removed first.
                // CancellationToken.None lets that cleanup finish even if cancellation has already
                // been requested.
                if (Directory.Exists(stagingPath))
                    await _stagingCleanupService.CleanupRunAsync(cleanupContext, CancellationToken.None);
                Directory.CreateDirectory(dataPath);

                // Any fully qualified local source turns on snapshot mode. Every local volume is
                // then snapshotted, and EnsureAllLocalVolumesAreBound throws before staging if any
                // volume has no binding.
                var requiresLocalVss = OperatingSystem.IsWindows() && job.SourcePaths.Any(IsLocalVolumePath);

                if (requiresLocalVss)
                {
                    sessionLogger.LogStep("VSS_SNAPSHOT");
                    updateJobStatus?.Invoke(jobId, "Snapshotting...", null, null, false, 8, -1);
                    vssBindings = CreateVssSourceBindings(job.SourcePaths, cleanupContext, cancellationToken);
                    EnsureAllLocalVolumesAreBound(job.SourcePaths, vssBindings);
                }
                else if (!string.IsNullOrEmpty(sourcePathOverride))
                {
                    cancellationToken.ThrowIfCancellationRequested();
                    legacyVssLink = Path.Combine(stagingPath, $"VSS_{Guid.NewGuid():N}");
                    _stagingService.CreateVssSymbolicLink(legacyVssLink, sourcePathOverride);
                    _stagingCleanupService.TrackLegacyVssLink(cleanupContext, legacyVssLink);
                }

                // The discovery pass sizes each source through the same path the copy will read,
                // whether snapshot, link or live path. Each UNC source is sized inside its own
                // credential scope. A source that cannot be sized counts as 0 bytes rather than
                // stopping the run.
                var processedSources = 0;
                var totalFilesAccumulated = 0;
                var totalSources = job.SourcePaths.Count;
                long plannedSourceBytes = 0;
                foreach (var source in job.SourcePaths)
                {
                    cancellationToken.ThrowIfCancellationRequested();
                    using var sourceNetworkScope = CreateSourceNetworkScope(job, source);
                    var sourceToMeasure = ResolveSourcePathForSnapshot(source, vssBindings, legacyVssLink, requiresLocalVss);
                    plannedSourceBytes += GetPathSize(sourceToMeasure);
                    progressOrchestrator.ReportDiscoveryProgress(processedSources + 1, totalSources, source, plannedSourceBytes);
                    processedSources++;
                }

                // When nothing measurable was found, no aggregator is created and the copy calls
                // receive null, so staging progress is not reported in bytes.
                var stagingProgressAggregator = plannedSourceBytes > 0
                    ? new FileTransferProgressAggregator(
                        plannedSourceBytes,
                        snapshot => progressOrchestrator.ReportStagingProgress(
                            snapshot.TransferredBytes,
                            snapshot.TotalBytes,
                            snapshot.CurrentItem,
                            plannedSourceBytes,
                            snapshot.ThroughputBytesPerSecond,
                            snapshot.EstimatedSecondsRemaining))
                    : null;
                progressOrchestrator.ReportStagingStarted(plannedSourceBytes, plannedSourceBytes);

                // The set is shared by all sources and compares names without regard to case. Two
                // sources with the same final name therefore get distinct top-level folders under
                // Data instead of merging.
                var usedStagingRootNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

                // Each source is copied inside its own network scope. An ordinary exception marks
                // only that source as failed, and the loop moves on. A cancellation is rethrown so
                // the outer catch can report Cancelled.
                foreach (var source in job.SourcePaths)
                {
                    cancellationToken.ThrowIfCancellationRequested();
                    try
                    {
                        using (CreateSourceNetworkScope(job, source))
                        {
                            var sourceToCopy = ResolveSourcePathForSnapshot(source, vssBindings, legacyVssLink, requiresLocalVss);

                            // The folder copy returns lists of successful and failed files. Every
                            // successful file is logged with its relative path and size, and every
                            // failed file is counted toward the abort check below.
                            if (Directory.Exists(sourceToCopy))
                            {
                                var dest = Path.Combine(dataPath, CreateUniqueStagingRootName(source, preserveExtension: false, usedStagingRootNames));
                                var copyResult = await _stagingService.CopyDirectoryAsync(sourceToCopy, dest, stagingProgressAggregator, cancellationToken);
                                cancellationToken.ThrowIfCancellationRequested();
                                foreach (var copiedFile in copyResult.SuccessfulFiles)
                                {
                                    cancellationToken.ThrowIfCancellationRequested();
                                    sessionLogger.LogFileAction(copiedFile.RelativePath, true, copiedFile.Size, null);
                                    totalFilesAccumulated++;
                                    sourceSizeAccumulated += copiedFile.Size;
                                }

                                foreach (var failedFile in copyResult.FailedFiles)
                                {
                                    cancellationToken.ThrowIfCancellationRequested();
                                    sessionLogger.LogFileAction(failedFile.SourcePath, false, 0, failedFile.ErrorMessage);
                                    failedFilesAccumulated++;
                                }
                            }
                            else if (File.Exists(sourceToCopy))
                            {
                                var dest = Path.Combine(dataPath, CreateUniqueStagingRootName(source, preserveExtension: true, usedStagingRootNames));
                                var parentDir = Path.GetDirectoryName(dest);
                                if (!string.IsNullOrWhiteSpace(parentDir) && !Directory.Exists(parentDir))
                                    Directory.CreateDirectory(parentDir);

                                await _stagingService.CopyFileAsync(sourceToCopy, dest, stagingProgressAggregator, cancellationToken);
                                var fi = new FileInfo(dest);
                                sessionLogger.LogFileAction(fi.Name, true, fi.Length, null);
                                totalFilesAccumulated++;
                                sourceSizeAccumulated += fi.Length;
                            }
                            else
                            {
                                sessionLogger.LogFileAction(source, false, 0, "Source path not found.");
                                failedFilesAccumulated++;
                            }
                        }

                        // After each source, the status carries the running file count and passes
                        // -1 for the percentage.
                        updateJobStatus?.Invoke(jobId, "Staging Files...", null, null, false, -1, totalFilesAccumulated);
                        cancellationToken.ThrowIfCancellationRequested();
                    }
                    catch (OperationCanceledException)
                    {
                        throw;
                    }
                    catch (Exception ex)
                    {
                        sessionLogger.LogFileAction(source, false, 0, ex.Message);
                        failedFilesAccumulated++;
                    }
                }

                cancellationToken.ThrowIfCancellationRequested();

                // Any failed item stops the run before compression, so a partial archive is never
                // made. This IOException reaches the generic catch, which classifies it, reports
                // Failed and sends a support email.
                if (failedFilesAccumulated > 0)
                {
                    throw new IOException(
                        $"Backup staging could not copy {failedFilesAccumulated} source item(s). " +
                        $"The backup was stopped to avoid creating an incomplete archive. Review the " +
                        $"file failure entries above, close the application holding those files if needed, or enable VSS for this job.");
                }

                // The staged byte total is recomputed from the files on disk in Data. It replaces
                // the sum gathered from the copy results and is used for all later reporting.
                progressOrchestrator.ReportStagingCompleted(plannedSourceBytes, plannedSourceBytes);
                sourceSizeAccumulated = Directory.Exists(dataPath)
                    ? Directory.GetFiles(dataPath, "*", SearchOption.AllDirectories).Sum(f => new FileInfo(f).Length)
                    : 0;

                // In Zip mode the whole Data folder is compressed into Backup.zip. The password is
                // passed only when encryption is active. The transfer size is then the zip file's
                // size, which can be smaller than the staged bytes.
                if (effectiveZipMode)
                {
                    updateJobStatus?.Invoke(jobId, "Compressing...", null, null, false, 30, -1);
                    progressOrchestrator.ReportCompressionStarted(useEncryptedZip, sourceSizeAccumulated);
                    cancellationToken.ThrowIfCancellationRequested();
                    // The compression reporter is created only when the discovery pass found
                    // bytes, because that is the same condition the staging aggregator uses.
                    await _compressionService.CreateZipFromDirectoryAsync(
                        dataPath,
                        zipFilePath,
                        useEncryptedZip,
                        useEncryptedZip ? archivePassword : null,
                        plannedSourceBytes > 0
                            ? new Progress<CompressionProgressSnapshot>(
                                snapshot => progressOrchestrator.ReportCompressionProgress(
                                    snapshot.ProcessedBytes,
                                    snapshot.TotalBytes,
                                    snapshot.CurrentItem,
                                    sourceSizeAccumulated,
                                    snapshot.ThroughputBytesPerSecond,
                                    snapshot.EstimatedSecondsRemaining))
                            : null,
                        cancellationToken);
                    cancellationToken.ThrowIfCancellationRequested();
                    finalTransferSize = _compressionService.GetFileSize(zipFilePath);
                    progressOrchestrator.ReportCompressionCompleted(finalTransferSize, sourceSizeAccumulated);
                }
                else
                {
                    // Without compression, the staged files are what gets transferred, so the
                    // transfer size equals the staged byte total. The same completed event fires,
                    // so both modes produce the same progress sequence.
                    updateJobStatus?.Invoke(jobId, "Preparing Transfer...", null, null, false, 30, -1);
                    progressOrchestrator.ReportCompressionSkipped(sourceSizeAccumulated);
                    cancellationToken.ThrowIfCancellationRequested();
                    finalTransferSize = sourceSizeAccumulated;
                    progressOrchestrator.ReportCompressionCompleted(finalTransferSize, sourceSizeAccumulated);
                }

                // A zero total is not written to the session log, so an empty run keeps whatever
                // default the logger has.
                if (finalTransferSize > 0) sessionLogger.SetTotalSize(finalTransferSize);

                updateJobStatus?.Invoke(jobId, "Transferring...", null, null, false, 60, -1);
                progressOrchestrator.ReportUploadStarted(
                    job.ProviderType == ProviderType.LocalNetwork ? "Copying backup to destination" : "Uploading backup to cloud",
                    finalTransferSize,
                    sourceSizeAccumulated);
                // Both transfer methods receive the Data folder and the zip path. Which one is
                // sent, along with any retention of older runs, is decided inside the transfer
                // service. A null retention result skips the retention report.
                if (job.ProviderType == ProviderType.LocalNetwork)
                {
                    retentionResult = await _transferService.ExecuteLocalTransferAsync(
                        job,
                        dataPath,
                        destinationRunFolderName,
                        destinationZipFileName,
                        zipFilePath,
                        sourceSizeAccumulated,
                        progressOrchestrator,
                        cancellationToken);
                }
                else
                {
                    retentionResult = await _transferService.ExecuteCloudTransferAsync(
                        job,
                        dataPath,
                        destinationRunFolderName,
                        destinationZipFileName,
                        zipFilePath,
                        sourceSizeAccumulated,
                        progressOrchestrator,
                        cancellationToken);
                }

                cancellationToken.ThrowIfCancellationRequested();
                progressOrchestrator.ReportUploadCompleted(finalTransferSize, sourceSizeAccumulated, job.ProviderType == ProviderType.LocalNetwork ? "Transfer completed" : "Upload completed");

                sessionLogger.MarkDestinationTransferSuccessful(job.ProviderType == ProviderType.LocalNetwork);
                if (retentionResult != null)
                {
                    sessionLogger.LogRetentionResult(retentionResult);
                    progressOrchestrator.ReportRetention(retentionResult.ToSummary(), finalTransferSize, sourceSizeAccumulated);
                }
                // Success is reported in a fixed order: session log status, job status with the
                // finish time and an empty message, finalizing and completed progress events, and
                // the completion signal with both byte totals.
                sessionLogger.SetStatus("COMPLETED");
                updateJobStatus?.Invoke(jobId, "Success", DateTime.Now, string.Empty, false, 100, -1);
                progressOrchestrator.ReportFinalizing(finalTransferSize, sourceSizeAccumulated);
                progressOrchestrator.ReportCompleted(finalTransferSize, sourceSizeAccumulated);
                await signalCompletion.Invoke(job.Name, job.JobId, true, finalTransferSize, sourceSizeAccumulated, null, false);
            }
            catch (OperationCanceledException)
            {
                sessionLogger.LogGeneralFailure("Cancelled by user.");
                sessionLogger.SetStatus("CANCELLED");
                updateJobStatus?.Invoke(jobId, "Cancelled", null, "Cancelled by user.", false, progressOrchestrator.CurrentPercent, -1);
                progressOrchestrator.ReportTerminal("Cancelled", "Cancelled by user.", finalTransferSize, sourceSizeAccumulated);
                await signalCompletion.Invoke(job.Name, job.JobId, false, finalTransferSize, sourceSizeAccumulated, "Cancelled by user.", true);
            }
            catch (CloudStorageException ex)
            {
                var errorMessage = BuildFailureMessage(ex, job);
                sessionLogger.LogGeneralFailure(errorMessage);
                sessionLogger.SetStatus("FAILED");
                updateJobStatus?.Invoke(jobId, "Failed", null, errorMessage, true, -1, -1);
                progressOrchestrator.ReportTerminal("Failed", errorMessage, 0, sourceSizeAccumulated);
                await NotifySupportOfBackupFailureAsync(job, jobStartedAt, errorMessage, ex, sessionLogger.GetRecentExcerpt(maxLines: 30));
                await signalCompletion.Invoke(job.Name, job.JobId, false, 0, sourceSizeAccumulated, errorMessage, false);
            }
            catch (Exception ex)
            {
                var errorMessage = BuildFailureMessage(ex, job);
                sessionLogger.LogGeneralFailure(errorMessage);
                sessionLogger.SetStatus("FAILED");
                updateJobStatus?.Invoke(jobId, "Failed", null, errorMessage, true, -1, -1);
                progressOrchestrator.ReportTerminal("Failed", errorMessage, 0, sourceSizeAccumulated);
                await NotifySupportOfBackupFailureAsync(job, jobStartedAt, errorMessage, ex, sessionLogger.GetRecentExcerpt(maxLines: 30));
                await signalCompletion.Invoke(job.Name, job.JobId, false, 0, sourceSizeAccumulated, errorMessage, false);
            }
            finally
            {
                await _stagingCleanupService.CleanupRunAsync(cleanupContext, CancellationToken.None);
            }
        }

        /// <summary>
        /// One snapshot is taken per distinct volume, not per source. For example, sources
        /// C:\Users\a, c:\Temp and D:\x give the roots C:\ and D:\. Each snapshot is tracked in the
        /// cleanup context right after it is created, so the ones already made are still released
        /// if a later volume fails.
        /// </summary>
        private List<VssSourceBinding> CreateVssSourceBindings(
            IEnumerable<string> sourcePaths,
            StagingRunCleanupContext cleanupContext,
            CancellationToken cancellationToken)
        {
            var bindings = new List<VssSourceBinding>();
            // Roots are normalized to end in a backslash and deduplicated without regard to case.
            // That matches the form ResolveSourcePathForSnapshot uses for its prefix test.
            var volumeRoots = sourcePaths
                .Where(path => !string.IsNullOrWhiteSpace(path))
                .Where(path => !NetworkConnectionScope.IsUnc(path))
                .Select(Path.GetPathRoot)
                .Where(root => !string.IsNullOrWhiteSpace(root))
                .Select(root => root!.EndsWith("\\", StringComparison.Ordinal) ? root! : root + "\\")
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();

            foreach (var volumeRoot in volumeRoots)
            {
                cancellationToken.ThrowIfCancellationRequested();
                var snapshot = _vssSnapshotService.CreateSnapshot(volumeRoot);
                _stagingCleanupService.TrackVssSnapshot(cleanupContext, snapshot.SnapshotId, volumeRoot);
                bindings.Add(new VssSourceBinding(volumeRoot, snapshot.DeviceObject, snapshot.SnapshotId));
                _logger.LogInformation(
                    "VSS snapshot mapped for volume {VolumeRoot}. DevicePath={DevicePath}",
                    volumeRoot,
                    snapshot.DeviceObject);
            }

            return bindings;
        }

        /// <summary>
        /// Accepts only non-blank, non-UNC, fully qualified paths that have a root. So C:\Data
        /// qualifies, while a drive-relative form like C:Data or a UNC share does not.
        /// </summary>
        private static bool IsLocalVolumePath(string path)
        {
            return !string.IsNullOrWhiteSpace(path)
                && !NetworkConnectionScope.IsUnc(path)
                && Path.IsPathFullyQualified(path)
                && !string.IsNullOrWhiteSpace(Path.GetPathRoot(path));
        }

        /// <summary>
        /// Repeats the root normalization from the snapshot step and lists every local root that
        /// has no binding. The run stops rather than fall back to reading live files.
        /// </summary>
        private static void EnsureAllLocalVolumesAreBound(
            IEnumerable<string> sourcePaths,
            IReadOnlyCollection<VssSourceBinding> bindings)
        {
            var boundVolumes = new HashSet<string>(bindings.Select(binding => binding.VolumeRoot), StringComparer.OrdinalIgnoreCase);

            var unboundVolumes = sourcePaths
                .Where(IsLocalVolumePath)
                .Select(Path.GetPathRoot)
                .Where(root => !string.IsNullOrWhiteSpace(root))
                .Select(root => root!.EndsWith("\\", StringComparison.Ordinal) ? root! : root + "\\")
                .Where(root => !boundVolumes.Contains(root))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();

            if (unboundVolumes.Count > 0)
            {
                throw new IOException(
                    "VSS protection was required but no snapshot binding was created for local volume(s): " +
                    string.Join(", ", unboundVolumes) +
                    ". The backup was stopped so no live files can be staged.");
            }
        }

        /// <summary>
        /// Maps a source to the path that should actually be read. The longest matching volume root
        /// wins. With a binding C:\ and snapshot root S, C:\Data\x becomes S\Data\x, and C:\ itself
        /// becomes S. Next comes the override link. A local path left unmatched in snapshot mode
        /// throws, and anything else, such as a UNC path, is returned unchanged.
        /// </summary>
        private static string ResolveSourcePathForSnapshot(
            string sourcePath,
            IReadOnlyCollection<VssSourceBinding> bindings,
            string? legacyVssLink,
            bool requiresLocalVss)
        {
            foreach (var binding in bindings.OrderByDescending(binding => binding.VolumeRoot.Length))
            {
                if (!sourcePath.StartsWith(binding.VolumeRoot, StringComparison.OrdinalIgnoreCase))
                    continue;

                var relative = Path.GetRelativePath(binding.VolumeRoot, sourcePath);
                return string.Equals(relative, ".", StringComparison.Ordinal)
                    ? binding.SnapshotRootPath
                    : Path.Combine(binding.SnapshotRootPath, relative);
            }

            // The override branch drops the first three characters, which assumes a drive prefix
            // like D:\. For example, D:\Docs\a becomes <link>\Docs\a, and a bare root maps to the
            // link itself.
            if (!string.IsNullOrWhiteSpace(legacyVssLink) && !NetworkConnectionScope.IsUnc(sourcePath))
            {
                var relative = sourcePath.Length > 3 ? sourcePath.Substring(3) : string.Empty;
                return Path.Combine(legacyVssLink, relative);
            }

            if (requiresLocalVss && IsLocalVolumePath(sourcePath))
            {
                throw new IOException(
                    $"Refusing to stage local source '{sourcePath}' from the live volume because its VSS snapshot path could not be resolved.");
            }

            return sourcePath;
        }

        /// <summary>
        /// Always returns a disposable scope so callers can wrap every source in a using block.
        /// Credentials are enabled only for UNC sources that have a matching stored entry. The
        /// stored password is unprotected from Base64 at the moment the scope is created.
        /// </summary>
        private static IDisposable CreateSourceNetworkScope(BackupJob? job, string sourcePath)
        {
            if (job == null || string.IsNullOrWhiteSpace(sourcePath) || !NetworkConnectionScope.IsUnc(sourcePath))
            {
                return new NetworkConnectionScope(sourcePath, enableCredentials: false);
            }

            var credentialEntry = FindSourceNetworkCredential(job, sourcePath);
            if (credentialEntry == null)
            {
                return new NetworkConnectionScope(sourcePath, enableCredentials: false);
            }

            var password = MachineSecretProtector.UnprotectFromBase64(credentialEntry.PasswordEncrypted);
            return new NetworkConnectionScope(
                sourcePath,
                enableCredentials: true,
                username: credentialEntry.Username,
                password: password,
                domain: credentialEntry.Domain);
        }

        /// <summary>
        /// Matching compares the source's share root with each entry's share root, both with
        /// trailing backslashes trimmed and without regard to case. Sorting by length only decides
        /// between entries that are equal after trimming, such as a root with and without a
        /// trailing backslash; the longer one is returned. Blank or null entries are skipped.
        /// </summary>
        private static NetworkSourceCredential? FindSourceNetworkCredential(BackupJob job, string sourcePath)
        {
            if (job.SourceNetworkCredentials == null || job.SourceNetworkCredentials.Count == 0)
                return null;

            var sourceShareRoot = NetworkConnectionScope.ExtractShareRoot(sourcePath);
            if (string.IsNullOrWhiteSpace(sourceShareRoot))
                return null;

            return job.SourceNetworkCredentials
                .Where(c => c != null && !string.IsNullOrWhiteSpace(c.ShareRoot))
                .OrderByDescending(c => c.ShareRoot!.Length)
                .FirstOrDefault(c => string.Equals(c.ShareRoot!.TrimEnd('\\'), sourceShareRoot.TrimEnd('\\'), StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Returns a file's length or the recursive total of a folder's files. Any exception, such
        /// as access denied partway through the folder scan, is swallowed and the whole result
        /// becomes 0, not a partial sum.
        /// </summary>
        private static long GetPathSize(string path)
        {
            try
            {
                if (File.Exists(path))
                    return new FileInfo(path).Length;

                if (Directory.Exists(path))
                    return Directory.GetFiles(path, "*", SearchOption.AllDirectories)
                        .Sum(file => new FileInfo(file).Length);
            }
            catch
            {
            }

            return 0;
        }

        /// <summary>
        /// Tries three forms in turn, each sanitized. Take sources C:\A\Reports, D:\B\Reports and
        /// E:\B\Reports: they become Reports, then Reports_B, then Reports_2, because Reports_B is
        /// already taken. Files keep their extension, so C:\X\a.txt and D:\Y\a.txt become a.txt and
        /// a_Y.txt. The numeric loop always ends, because each suffix is new.
        /// </summary>
        private static string CreateUniqueStagingRootName(string sourcePath, bool preserveExtension, ISet<string> usedNames)
        {
            var primaryName = SanitizePathSegment(GetPrimaryStagingRootName(sourcePath));
            if (string.IsNullOrWhiteSpace(primaryName))
                primaryName = "Source";

            if (usedNames.Add(primaryName))
                return primaryName;

            var parentContext = SanitizePathSegment(GetParentContextName(sourcePath));
            if (!string.IsNullOrWhiteSpace(parentContext))
            {
                var contextualName = SanitizePathSegment(AppendSuffix(primaryName, parentContext, preserveExtension));
                if (usedNames.Add(contextualName))
                    return contextualName;
            }

            var suffix = 2;
            while (true)
            {
                var candidate = SanitizePathSegment(AppendSuffix(primaryName, suffix.ToString(), preserveExtension));
                if (usedNames.Add(candidate))
                    return candidate;

                suffix++;
            }
        }

        /// <summary>
        /// Uses the last path segment, ignoring trailing separators. For a bare drive root there is
        /// no segment, so the root is turned into a name: C:\ becomes Drive_C.
        /// </summary>
        private static string GetPrimaryStagingRootName(string sourcePath)
        {
            var normalized = sourcePath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            var fileName = Path.GetFileName(normalized);
            if (!string.IsNullOrWhiteSpace(fileName))
                return fileName;

            var root = Path.GetPathRoot(sourcePath) ?? sourcePath;
            root = root.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            if (string.IsNullOrWhiteSpace(root))
                return "Source";

            return "Drive_" + root.Replace(":", string.Empty).Replace("\\", "_").Replace("/", "_");
        }

        /// <summary>
        /// Returns the parent folder's name, or a Drive_ name when the parent is a volume root. For
        /// example, C:\Data has the parent context Drive_C, so a second source D:\Data is staged as
        /// Data_Drive_D.
        /// </summary>
        private static string GetParentContextName(string sourcePath)
        {
            var normalized = sourcePath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            var parent = Path.GetDirectoryName(normalized);
            if (string.IsNullOrWhiteSpace(parent))
                return string.Empty;

            var parentName = Path.GetFileName(parent.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar));
            if (!string.IsNullOrWhiteSpace(parentName))
                return parentName;

            var root = Path.GetPathRoot(parent) ?? parent;
            root = root.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            return string.IsNullOrWhiteSpace(root)
                ? string.Empty
                : "Drive_" + root.Replace(":", string.Empty).Replace("\\", "_").Replace("/", "_");
        }

        /// <summary>
        /// Without extension handling, the suffix is appended after an underscore. With it, the
        /// suffix goes before the extension, so report.txt with 2 becomes report_2.txt. A name with
        /// an empty stem, such as .gitignore, falls back to the plain form: .gitignore_2.
        /// </summary>
        private static string AppendSuffix(string baseName, string suffix, bool preserveExtension)
        {
            if (string.IsNullOrWhiteSpace(baseName))
                return suffix;

            if (string.IsNullOrWhiteSpace(suffix))
                return baseName;

            if (!preserveExtension)
                return baseName + "_" + suffix;

            var extension = Path.GetExtension(baseName);
            var stem = Path.GetFileNameWithoutExtension(baseName);
            if (string.IsNullOrWhiteSpace(extension) || string.IsNullOrWhiteSpace(stem))
                return baseName + "_" + suffix;

            return stem + "_" + suffix + extension;
        }

        /// <summary>
        /// Replaces each character that is invalid in a file name with an underscore, trims
        /// whitespace, then strips trailing dots and spaces. A blank result becomes "BackupJob", so
        /// this method never returns an empty name.
        /// </summary>
        internal static string SanitizePathSegment(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                return "BackupJob";

            var invalidChars = Path.GetInvalidFileNameChars();
            var sanitized = new string(value.Select(ch => invalidChars.Contains(ch) ? '_' : ch).ToArray()).Trim();
            sanitized = sanitized.TrimEnd('.', ' ');

            return string.IsNullOrWhiteSpace(sanitized) ? "BackupJob" : sanitized;
        }

        /// <summary>
        /// Pairs a normalized volume root, ending in a backslash, with the device path the snapshot
        /// exposes and the snapshot id.
        /// </summary>
        private sealed class VssSourceBinding
        {
            public VssSourceBinding(string volumeRoot, string snapshotRootPath, string snapshotId)
            {
                VolumeRoot = volumeRoot;
                SnapshotRootPath = snapshotRootPath;
                SnapshotId = snapshotId;
            }

            public string VolumeRoot { get; }
            public string SnapshotRootPath { get; }
            public string SnapshotId { get; }
        }

        /// <summary>
        /// Makes up to three readiness checks. Only a failure classified as NetworkUnavailable is
        /// retried, after 2 and then 5 seconds, so all waits add up to about 7 seconds. Any other
        /// category stops at once. Cancelling during a delay throws, which the caller reports as
        /// Cancelled. The starting failure info is replaced after the first failed check.
        /// </summary>
        private async Task<CloudReadinessResult> WaitForCloudReadinessAsync(ICloudStorageService cloud, BackupJob job, CancellationToken cancellationToken)
        {
            Exception? lastException = null;
            var lastFailureInfo = BackupFailureClassifier.ClassifyMessage(
                "Cloud provider readiness check failed.",
                job.ProviderType,
                job.LocalFolderPath);

            for (int attempt = 1; attempt <= 3; attempt++)
            {
                cancellationToken.ThrowIfCancellationRequested();
                if (await cloud.IsReadyAsync())
                {
                    return CloudReadinessResult.Ready();
                }

                // The provider's last readiness exception is read after each failed check, so the
                // classification reflects the latest attempt.
                lastException = cloud.LastReadinessException;
                lastFailureInfo = ClassifyCloudReadinessFailure(lastException, job);

                if (lastFailureInfo.Category != BackupFailureCategory.NetworkUnavailable)
                {
                    break;
                }

                if (attempt < 3)
                {
                    var delaySeconds = attempt == 1 ? 2 : 5;
                    _logger.LogInformation(
                        "Cloud readiness check failed for job {JobId} ({JobName}) due to connectivity. Retrying in {DelaySeconds}s. Attempt {Attempt}/{MaxAttempts}.",
                        job.JobId,
                        job.Name,
                        delaySeconds,
                        attempt,
                        3);

                    await Task.Delay(TimeSpan.FromSeconds(delaySeconds), cancellationToken);
                }
            }

            return CloudReadinessResult.NotReady(
                BuildCloudReadinessMessage(lastFailureInfo),
                lastFailureInfo,
                lastException);
        }

        /// <summary>
        /// Classifies the provider's exception when one is available. Without one, it classifies a
        /// generic message instead, so a category is always produced.
        /// </summary>
        private static BackupFailureInfo ClassifyCloudReadinessFailure(Exception? exception, BackupJob job)
        {
            if (exception != null)
            {
                return BackupFailureClassifier.Classify(exception, job.ProviderType, job.LocalFolderPath);
            }

            return BackupFailureClassifier.ClassifyMessage(
                "The cloud provider readiness check failed.",
                job.ProviderType,
                job.LocalFolderPath);
        }

        /// <summary>
        /// Adds a suffix to the classifier's user message. Only NetworkUnavailable is worded as
        /// deferred, which matches the Deferred status chosen by the caller.
        /// </summary>
        private static string BuildCloudReadinessMessage(BackupFailureInfo failureInfo)
        {
            return failureInfo.Category switch
            {
                BackupFailureCategory.AuthenticationRequired => failureInfo.UserMessage + " Backup could not start.",
                BackupFailureCategory.NetworkUnavailable => failureInfo.UserMessage + " The backup has been deferred and can be run again after connectivity is restored.",
                _ => failureInfo.UserMessage + " Backup could not start."
            };
        }

        /// <summary>
        /// Builds a diagnostic report from the job, the cached license and the failure, then emails
        /// it. Any exception during this, including a failed send, is logged as a warning and
        /// swallowed, so a notification problem never changes the job's reported outcome.
        /// CloudStorageException is unwrapped to its inner exception for classification and the
        /// technical details.
        /// </summary>
        private async Task NotifySupportOfBackupFailureAsync(
            BackupJob job,
            DateTime jobStartedAt,
            string failureMessage,
            Exception? exception = null,
            string? logExcerpt = null)
        {
            try
            {
                var diagnosticException = exception is CloudStorageException cse && cse.InnerException != null
                    ? cse.InnerException
                    : exception;
                var failureInfo = diagnosticException != null
                    ? BackupFailureClassifier.Classify(diagnosticException, job.ProviderType, job.LocalFolderPath)
                    : BackupFailureClassifier.ClassifyMessage(failureMessage, job.ProviderType, job.LocalFolderPath);
                var license = _licenseService.GetCachedLicenseSnapshot();
                var report = new BackupFailureDiagnosticReport
                {
                    ReportedAt = DateTime.Now,
                    JobStartedAt = jobStartedAt,
                    AppVersion = typeof(BackupExecutionEngine).Assembly.GetName().Version?.ToString() ?? "Not available",
                    MachineName = Environment.MachineName,
                    ServiceAccount = Environment.UserName,
                    LicenseType = license.LicenseType,
                    LicenseStatus = license.validation_status,
                    LicenseValidTill = license.expires_at,
                    LicenseKeyMasked = _licenseService.GetMaskedSavedLicenseKey(),
                    ClientName = license.name,
                    ClientEmail = license.email,
                    ClientPhone = license.phone,
                    ClientLocation = BuildClientLocation(license),
                    JobId = job.JobId.ToString(),
                    JobName = job.Name,
                    Provider = ResolveProviderLabel(job),
                    DestinationSummary = BuildDestinationSummary(job),
                    SourceSummary = BuildSourceSummary(job),
                    CompressionMode = job.CompressionMode.ToString(),
                    EncryptionMode = ResolveEncryptionSummary(job),
                    RetentionDays = job.RetentionDays,
                    FailureCategory = failureInfo.Category.ToString(),
                    FailureMessage = string.IsNullOrWhiteSpace(failureMessage) ? failureInfo.UserMessage : failureMessage,
                    TechnicalError = BuildTechnicalError(diagnosticException),
                    LogExcerpt = logExcerpt ?? string.Empty
                };

                await EmailProvider.SendBackupFailureDiagnosticEmailAsync(report);
            }
            catch (Exception emailEx)
            {
                _logger.LogWarning(emailEx, "Backup failure diagnostic email could not be sent for job {JobId} ({JobName}).", job.JobId, job.Name);
            }
        }

        /// <summary>
        /// Joins city, district and state with commas, skipping any blank part; for example, a
        /// blank district gives "city, state".
        /// </summary>
        private static string BuildClientLocation(ValidateResponse license)
        {
            var parts = new[] { license.city, license.district, license.state }
                .Where(part => !string.IsNullOrWhiteSpace(part))
                .Select(part => part.Trim());
            return string.Join(", ", parts);
        }

        /// <summary>
        /// Local jobs are labelled by whether the destination is a network path, and cloud jobs by
        /// their provider enum name.
        /// </summary>
        private static string ResolveProviderLabel(BackupJob job)
        {
            if (job.ProviderType == ProviderType.LocalNetwork)
                return job.IsNetworkPath ? "Network / NAS" : "Local / External Storage";

            return job.ProviderType.ToString();
        }

        /// <summary>
        /// A cloud job with no destination path is described as using the provider root or the
        /// older id-only form. The account id falls back to "Not available" when blank.
        /// </summary>
        private static string BuildDestinationSummary(BackupJob job)
        {
            if (job.ProviderType == ProviderType.LocalNetwork)
                return string.IsNullOrWhiteSpace(job.LocalFolderPath) ? "Not configured" : job.LocalFolderPath;

            var destination = string.IsNullOrWhiteSpace(job.DestinationFolderPath)
                ? "Provider root or legacy destination"
                : job.DestinationFolderPath;
            return $"{job.ProviderType} path: {destination}; AccountId: {SafeValue(job.CloudAccountId)}";
        }

        /// <summary>
        /// Lists at most the first eight sources, one per line, and adds a count of the rest. For
        /// example, eleven sources give eight lines plus "... plus 3 more source(s)".
        /// </summary>
        private static string BuildSourceSummary(BackupJob job)
        {
            if (job.SourcePaths == null || job.SourcePaths.Count == 0)
                return "No sources configured";

            var previewItems = job.SourcePaths.Take(8).ToList();
            var suffix = job.SourcePaths.Count > previewItems.Count
                ? $"{Environment.NewLine}... plus {job.SourcePaths.Count - previewItems.Count} more source(s)"
                : string.Empty;
            return string.Join(Environment.NewLine, previewItems) + suffix;
        }

        /// <summary>
        /// Only tells Zip from non-Zip jobs, because whether encryption was used is a per-run
        /// argument that this helper does not receive.
        /// </summary>
        private static string ResolveEncryptionSummary(BackupJob job)
        {
            if (job.CompressionMode != BackupCompressionMode.Zip)
                return "Not applicable";

            return "Configured at run time";
        }

        /// <summary>
        /// Walks at most four levels of inner exceptions and writes each as type name and message
        /// on its own line.
        /// </summary>
        private static string BuildTechnicalError(Exception? exception)
        {
            if (exception == null)
                return "Not available";

            var parts = new List<string>();
            var current = exception;
            while (current != null && parts.Count < 4)
            {
                parts.Add(current.GetType().Name + ": " + current.Message);
                current = current.InnerException;
            }

            return string.Join(Environment.NewLine, parts);
        }

        private static string SafeValue(string? value)
        {
            return string.IsNullOrWhiteSpace(value) ? "Not available" : value.Trim();
        }

        /// <summary>
        /// Without a job, the exception is classified with no provider context. Otherwise a
        /// CloudStorageException is unwrapped to its inner exception, and the classification uses
        /// the job's provider and local folder path.
        /// </summary>
        private static string BuildFailureMessage(Exception exception, BackupJob? job)
        {
            if (job == null)
            {
                return BackupFailureClassifier.Classify(exception).UserMessage;
            }

            var effectiveException = exception is CloudStorageException cse && cse.InnerException != null
                ? cse.InnerException
                : exception;

            return BackupFailureClassifier.Classify(effectiveException, job.ProviderType, job.LocalFolderPath).UserMessage;
        }

        /// <summary>
        /// Holds the outcome of the readiness wait. Ready carries an empty message and no
        /// exception. NotReady carries the built message, the failure classification and the last
        /// provider exception.
        /// </summary>
        private sealed class CloudReadinessResult
        {
            private CloudReadinessResult(bool isReady, string message, BackupFailureInfo failureInfo, Exception? exception)
            {
                IsReady = isReady;
                Message = message;
                FailureInfo = failureInfo;
                Exception = exception;
            }

            public bool IsReady { get; }
            public string Message { get; }
            public BackupFailureInfo FailureInfo { get; }
            public Exception? Exception { get; }

            public static CloudReadinessResult Ready()
            {
                return new CloudReadinessResult(
                    true,
                    string.Empty,
                    BackupFailureClassifier.ClassifyMessage("Ready"),
                    null);
            }

            public static CloudReadinessResult NotReady(string message, BackupFailureInfo failureInfo, Exception? exception)
            {
                return new CloudReadinessResult(false, message, failureInfo, exception);
            }
        }
    }
}
