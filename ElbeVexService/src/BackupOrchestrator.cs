/*
 * Coordinates manual backup runs, archive restores and job status updates for a Windows service. A
 * manual run registers a per-job cancellation context, passes the work to the execution engine
 * with callbacks for progress, completion and status, and unregisters the context when the engine
 * returns or throws. Progress and completion events go through two unbounded channels, which
 * consumers drain with the wait and try-read methods. CancelJob finds the registered context,
 * cancels its token source and publishes one "Cancelling" status and progress notice built from
 * the last captured progress. UpdateJobStatus applies status-derived rules to the stored job
 * inside the repository's mutate callback.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Versioning;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;
using ElbeVex.Core;
using Microsoft.Extensions.Logging;

namespace ElbeVex.Service
{
    [SupportedOSPlatform("windows")]
    public class BackupOrchestrator
    {
        private readonly ILogger<BackupOrchestrator> _logger;
        private readonly JobRepository _repository;
        private readonly LicenseService _licenseService;
        private readonly BackupExecutionEngine _engine;
        private readonly CompressionService _compressionService;
        private readonly BackupTransferService _backupTransferService;

        /// <summary>
        /// Both channels are unbounded, so writes never wait for room and events queue until a
        /// consumer reads them.
        /// </summary>
        private readonly Channel<JobCompletedEvent> _completionChannel;
        private readonly Channel<JobProgressEvent> _progressChannel;
        /// <summary>
        /// One context per job id for each manual run in progress. An entry here is what makes a
        /// job cancellable through CancelJob, and it also keeps the last progress used in the
        /// cancellation message.
        /// </summary>
        private readonly ConcurrentDictionary<Guid, ManualRunContext> _manualRunContexts = new();

        public BackupOrchestrator(
            ILogger<BackupOrchestrator> logger,
            JobRepository repository,
            LicenseService licenseService,
            BackupExecutionEngine engine,
            CompressionService compressionService,
            BackupTransferService backupTransferService)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _repository = repository ?? throw new ArgumentNullException(nameof(repository));
            _licenseService = licenseService ?? throw new ArgumentNullException(nameof(licenseService));
            _engine = engine ?? throw new ArgumentNullException(nameof(engine));
            _compressionService = compressionService ?? throw new ArgumentNullException(nameof(compressionService));
            _backupTransferService = backupTransferService ?? throw new ArgumentNullException(nameof(backupTransferService));

            _completionChannel = Channel.CreateUnbounded<JobCompletedEvent>();
            _progressChannel = Channel.CreateUnbounded<JobProgressEvent>();
        }

        /// <summary>
        /// ReadAsync waits until an event is queued and throws OperationCanceledException if ct is
        /// cancelled first.
        /// </summary>
        public async Task<JobCompletedEvent> WaitForNextCompletionAsync(CancellationToken ct) =>
            await _completionChannel.Reader.ReadAsync(ct);

        public async Task<JobProgressEvent> WaitForNextProgressAsync(CancellationToken ct) =>
            await _progressChannel.Reader.ReadAsync(ct);

        /// <summary>
        /// Returns false at once when nothing is queued; the out value is then default, hence the
        /// null-forgiving operator.
        /// </summary>
        public bool TryReadNextCompletion(out JobCompletedEvent completionEvent) =>
            _completionChannel.Reader.TryRead(out completionEvent!);

        public bool TryReadNextProgress(out JobProgressEvent progressEvent) =>
            _progressChannel.Reader.TryRead(out progressEvent!);

        /// <summary>
        /// Completes when an item is available without consuming it; pair it with the TryRead
        /// methods to drain a batch.
        /// </summary>
        public async Task<bool> WaitForCompletionAvailableAsync(CancellationToken ct) =>
            await _completionChannel.Reader.WaitToReadAsync(ct);

        public async Task<bool> WaitForProgressAvailableAsync(CancellationToken ct) =>
            await _progressChannel.Reader.WaitToReadAsync(ct);

        /// <summary>
        /// Signature matches the completion callback handed to the engine; the timestamp is local
        /// time.
        /// </summary>
        private async Task SignalCompletion(string jobName, Guid jobId, bool success, long totalSize, long sourceSize, string? error = null, bool isCancelled = false)
        {
            await _completionChannel.Writer.WriteAsync(new JobCompletedEvent
            {
                JobName = jobName,
                JobId = jobId,
                IsSuccess = success,
                IsCancelled = isCancelled,
                ErrorMessage = error,
                TotalSize = totalSize,
                SourceSize = sourceSize,
                CompletionTime = DateTime.Now
            });
        }

        private void PublishProgress(JobProgressEvent progressEvent)
        {
            // TryWrite on an unbounded channel does not block, so progress can be published from
            // synchronous callbacks.
            _progressChannel.Writer.TryWrite(progressEvent);
        }

        public async Task ExecuteJobById(
            string jobId,
            string? sourcePathOverride = null,
            bool enableBackupEncryption = false,
            BackupEncryptionMode archiveEncryptionMode = BackupEncryptionMode.None,
            string? archivePassword = null)
        {
            // The empty GUID is rejected as well as unparseable text; CancelJob applies the same
            // check.
            if (!Guid.TryParse(jobId, out var parsedJobId) || parsedJobId == Guid.Empty)
            {
                throw new ArgumentException("Invalid job id.", nameof(jobId));
            }

            // The token source belongs to this run and is disposed by the unregister step in
            // finally, or directly below if registration fails.
            var cts = new CancellationTokenSource();
            var context = new ManualRunContext(cts);
            // TryAdd fails when a manual run for the same job is already registered, so two manual
            // runs of one job cannot overlap through this method; the new source was never shared,
            // so it is disposed here.
            if (!TryRegisterManualJobCancellation(parsedJobId, context))
            {
                cts.Dispose();
                throw new InvalidOperationException($"A manual run cancellation token is already registered for job {parsedJobId}.");
            }

            try
            {
                // The engine receives the original string id. The progress callback records into
                // the context before publishing, so a later cancel can report the latest percent,
                // phase and sizes.
                await _engine.ExecuteJobById(
                    jobId,
                    sourcePathOverride,
                    enableBackupEncryption,
                    archiveEncryptionMode,
                    archivePassword,
                    progressEvent =>
                    {
                        context.CaptureProgress(progressEvent);
                        PublishProgress(progressEvent);
                    },
                    SignalCompletion,
                    UpdateJobStatus,
                    cts.Token);
            }
            finally
            {
                // Runs even if the engine throws or is cancelled; after it, CancelJob for this id
                // returns false.
                TryUnregisterManualJobCancellation(parsedJobId);
            }
        }

        public bool CancelJob(string jobId)
        {
            if (!Guid.TryParse(jobId, out var parsedJobId) || parsedJobId == Guid.Empty)
            {
                return false;
            }

            // Only runs registered by ExecuteJobById can be stopped here.
            if (_manualRunContexts.TryGetValue(parsedJobId, out var context))
            {
                var cts = context.CancellationSource;
                // A repeated request on an already-cancelled source logs and returns true without
                // publishing again.
                if (!cts.IsCancellationRequested)
                {
                    _logger.LogInformation("Manual stop requested for job {JobId}", parsedJobId);
                    try
                    {
                        cts.Cancel();
                    }
                    catch (ObjectDisposedException)
                    {
                        // The run finished and released its source meanwhile.
                        return false;
                    }
                    // Published only after Cancel succeeded.
                    PublishCancellationRequested(parsedJobId, context);
                    return true;
                }

                _logger.LogInformation("Manual stop already requested for job {JobId}", parsedJobId);
                return true;
            }

            _logger.LogInformation("Manual stop rejected because job {JobId} is not currently cancellable.", parsedJobId);
            return false;
        }

        private void PublishCancellationRequested(Guid jobId, ManualRunContext context)
        {
            // Concurrent CancelJob calls can both reach this point; the interlocked flag lets only
            // one of them publish the notice for this run.
            if (!context.TryMarkCancellationPublished())
            {
                return;
            }

            // Example: a last phase of "Compressing" gives "Cancellation requested. Stopping
            // during compressing...".
            var phase = string.IsNullOrWhiteSpace(context.LastPhase) ? "current operation" : context.LastPhase;
            var message = $"Cancellation requested. Stopping during {phase.ToLowerInvariant()}...";
            // "Cancelling..." contains "Cancelling", so UpdateJobStatus treats it as a work
            // status, and the message, passed as the error argument, becomes LastErrorMessage.
            // LastFileCount is -1 here, so FileCount is set to 0 by the work-status rule.
            UpdateJobStatus(
                jobId.ToString(),
                "Cancelling...",
                null,
                message,
                false,
                context.LastPercent,
                context.LastFileCount);

            PublishProgress(new JobProgressEvent
            {
                JobId = jobId,
                Phase = "Cancelling",
                Percent = context.LastPercent,
                Message = message,
                TotalSizeBytes = context.LastTotalSizeBytes,
                SourceSizeBytes = context.LastSourceSizeBytes,
                AppendToLiveLog = true
            });
        }

        /// <summary>
        /// Per-run state: the token source plus the latest progress seen, used to describe the run
        /// when cancellation is requested.
        /// </summary>
        private sealed class ManualRunContext
        {
            /// <summary>
            /// 0 until the cancellation notice is published, then 1; changed only through
            /// Interlocked.
            /// </summary>
            private int _cancellationPublished;

            public ManualRunContext(CancellationTokenSource cancellationSource)
            {
                CancellationSource = cancellationSource ?? throw new ArgumentNullException(nameof(cancellationSource));
            }

            public CancellationTokenSource CancellationSource { get; }
            public int LastPercent { get; private set; }
            public string LastPhase { get; private set; } = "current operation";
            public long LastTotalSizeBytes { get; private set; }
            public long LastSourceSizeBytes { get; private set; }
            public int LastFileCount { get; private set; } = -1;

            public void CaptureProgress(JobProgressEvent progressEvent)
            {
                if (progressEvent == null)
                {
                    return;
                }

                // Percent is clamped to 0..100 and never goes down: 40 then 35 keeps 40, and 120
                // becomes 100.
                LastPercent = Math.Max(LastPercent, Math.Clamp(progressEvent.Percent, 0, 100));
                if (!string.IsNullOrWhiteSpace(progressEvent.Phase))
                {
                    LastPhase = progressEvent.Phase;
                }

                // Zero or negative sizes are skipped so an event without size data does not erase
                // a known size.
                if (progressEvent.TotalSizeBytes > 0)
                {
                    LastTotalSizeBytes = progressEvent.TotalSizeBytes;
                }

                if (progressEvent.SourceSizeBytes > 0)
                {
                    LastSourceSizeBytes = progressEvent.SourceSizeBytes;
                }
            }

            public bool TryMarkCancellationPublished()
            {
                // Exchange returns the previous value, so only the first caller sees 0 and gets
                // true.
                return Interlocked.Exchange(ref _cancellationPublished, 1) == 0;
            }
        }

        private bool TryRegisterManualJobCancellation(Guid jobId, ManualRunContext context)
        {
            return _manualRunContexts.TryAdd(jobId, context);
        }

        private bool TryUnregisterManualJobCancellation(Guid jobId)
        {
            // TryRemove succeeds for one caller only, so the source is disposed once.
            if (_manualRunContexts.TryRemove(jobId, out var removed))
            {
                try
                {
                    // A concurrent CancelJob may still hold this context; its Cancel then throws
                    // ObjectDisposedException, which it handles.
                    removed.CancellationSource.Dispose();
                }
                catch
                {
                    // Ignore source disposal races.
                }
                return true;
            }

            return false;
        }

        /// <summary>
        /// Exceptions from extraction propagate after the first log entry, so the completion entry
        /// is written only on success.
        /// </summary>
        public async Task RestoreArchiveAsync(string archivePath, string destinationDirectory, string? archivePassword = null)
        {
            if (string.IsNullOrWhiteSpace(archivePath))
                throw new ArgumentException("Archive path cannot be null or empty.", nameof(archivePath));
            if (string.IsNullOrWhiteSpace(destinationDirectory))
                throw new ArgumentException("Destination directory cannot be null or empty.", nameof(destinationDirectory));

            _logger.LogInformation("Restore requested. Archive={ArchivePath}, Destination={DestinationDirectory}", archivePath, destinationDirectory);
            await _compressionService.ExtractZipArchiveAsync(archivePath, destinationDirectory, archivePassword);
            _logger.LogInformation("Restore completed successfully. Archive={ArchivePath}, Destination={DestinationDirectory}", archivePath, destinationDirectory);
        }

        public void UpdateJobStatus(
            string jobId,
            string status,
            DateTime? lastRun = null,
            string? error = null,
            bool isFailure = false,
            double progress = -1,
            int files = -1)
        {
            // All changes happen on the job list given to the MutateJobs callback; an unknown id
            // leaves it unchanged.
            _repository.MutateJobs(jobs =>
            {
                // The id is matched as text, case-insensitively, against each job's GUID in the
                // default hyphenated format, so an id written with braces does not match.
                var job = jobs.FirstOrDefault(j => j.JobId.ToString().Equals(jobId, StringComparison.OrdinalIgnoreCase));
                if (job == null) return;

                job.Status = status;
                job.CloudProvider = job.ProviderType.ToString();

                // Deferred and work statuses are substring matches, so "Cancelling..." counts;
                // Success, Cancelled and Failed must match exactly.
                bool isDeferredStatus = status.Contains("Deferred", StringComparison.OrdinalIgnoreCase);
                bool isWorkStatus = status.Contains("Preparing", StringComparison.OrdinalIgnoreCase)
                    || status.Contains("Staging", StringComparison.OrdinalIgnoreCase)
                    || status.Contains("Compressing", StringComparison.OrdinalIgnoreCase)
                    || status.Contains("Uploading", StringComparison.OrdinalIgnoreCase)
                    || status.Contains("Cancelling", StringComparison.OrdinalIgnoreCase)
                    || status.Contains("Retrying", StringComparison.OrdinalIgnoreCase)
                    || status.Contains("Running", StringComparison.OrdinalIgnoreCase);

                bool isSuccessStatus = status.Equals("Success", StringComparison.OrdinalIgnoreCase);

                bool isCancelledStatus = status.Equals("Cancelled", StringComparison.OrdinalIgnoreCase);
                // The isFailure flag forces failure handling whatever the status text says.
                bool isFailureStatus = status.Equals("Failed", StringComparison.OrdinalIgnoreCase) || isFailure;

                // The blocks below run in order and later ones override earlier ones; if a status
                // contains both "Deferred" and a work word, the deferred branch wins.
                if (isDeferredStatus)
                {
                    job.ProgressValue = 0;
                    job.FileCount = 0;
                    if (error == null) job.LastErrorMessage = string.Empty;
                }
                else if (isWorkStatus)
                {
                    job.LastErrorMessage = string.Empty;

                    // -1 means "not supplied"; a work status resets these to 0, and explicit
                    // values below then override.
                    if (progress < 0) job.ProgressValue = 0;
                    if (files < 0) job.FileCount = 0;
                }

                // Applied after the branch resets, so an explicit message survives a work status
                // clearing the field.
                if (error != null)
                    job.LastErrorMessage = error;

                if (progress >= 0)
                    job.ProgressValue = progress;

                if (files >= 0)
                    job.FileCount = files;

                // Failure overrides any supplied progress: UpdateJobStatus(id, "Failed", progress:
                // 50) ends with ProgressValue 0 and RetryCount one higher.
                if (isFailureStatus)
                {
                    job.RetryCount++;
                    job.LastAttemptTime = DateTime.Now;
                    job.ProgressValue = 0;
                    job.FileCount = 0;
                }

                // The default message is set only when no message is already present, including
                // one passed in this call.
                if (isCancelledStatus)
                {
                    job.ProgressValue = 0;
                    job.FileCount = 0;
                    job.LastAttemptTime = null;
                    if (string.IsNullOrWhiteSpace(job.LastErrorMessage))
                    {
                        job.LastErrorMessage = "Cancelled by user.";
                    }
                }

                // Terminal status branch
                if (lastRun != null)
                {
                    // A lastRun value wins over the failure and cancel handling above: "Failed"
                    // with lastRun first increments RetryCount, then this resets it to 0, sets
                    // progress to 100 and clears any error just passed.
                    job.LastRunTime = lastRun;
                    job.RetryCount = 0;
                    job.LastAttemptTime = null;
                    job.ProgressValue = 100;
                    job.FileCount = 0;
                    job.LastErrorMessage = string.Empty;
                }
                else if (isSuccessStatus)
                {
                    // Success without lastRun sets progress to 100 but leaves RetryCount,
                    // LastRunTime and LastAttemptTime unchanged.
                    job.ProgressValue = 100;
                    job.FileCount = 0;
                    job.LastErrorMessage = string.Empty;
                }
            });
        }

        /// <summary>
        /// Job queries and edits go straight to the repository.
        /// </summary>
        public List<BackupJob> GetJobs() => _repository.LoadJobs();
        public void AddOrUpdateJob(BackupJob job) => _repository.AddOrUpdateJob(job);
        public void DeleteJob(string jobId) => _repository.DeleteJob(jobId);
    }
}
