/*
 * Maps one backup run's reports onto a single 0–100 percent scale split by stage: Preparing 5–8,
 * Staging 8–30, Compressing 30–58, Transferring 60–90 and Finishing 90–100. Each public report
 * calls Publish with the stage it belongs to and the stage the run is in afterwards. Under one
 * lock, Publish drops reports from a stage already left or arriving after a terminal report, then
 * advances the stage. It keeps percent from falling, decides whether the line is added to the live
 * log, and passes the event to the callback. Stage, percent, the skip flag and the throttling
 * state are shared across calling threads through _sync.
 */
using System;
using System.Diagnostics;
using ElbeVex.Core;

namespace ElbeVex.Service
{
    /// <summary>
    /// Turns the phase reports of one backup run into <see cref="JobProgressEvent"/>s for the App.
    /// The phase becomes the App's job status, so phase words are the ones the App treats as
    /// active (Preparing, Staging, Compressing, Uploading, Retrying) or terminal (Completed,
    /// Failed, Cancelled, Deferred, License). Percent only moves forward, and progress that
    /// arrives after its phase has completed is dropped.
    /// </summary>
    public sealed class BackupProgressOrchestrator
    {
        /// <summary>
        /// A throttled report is added to the live log once 8 seconds have passed, or once percent
        /// has risen 10 points since the last added line.
        /// </summary>
        private const double LiveLogIntervalSeconds = 8;
        private const int LiveLogPercentStep = 10;

        private readonly Guid _jobId;
        private readonly Action<JobProgressEvent>? _publishProgress;
        private readonly object _sync = new();
        private readonly Stopwatch _clock = Stopwatch.StartNew();
        private RunStage _stage = RunStage.Preparing;
        private int _currentPercent;
        private bool _compressionSkipped;
        /// <summary>
        /// The negative starting values make the first throttled report of a phase always pass. For
        /// example, at 0 seconds, 0 − (−8) = 8 meets the interval.
        /// </summary>
        private double _lastLiveLogAtSeconds = -LiveLogIntervalSeconds;
        private int _lastLiveLogPercent = -LiveLogPercentStep;

        /// <summary>
        /// Declaration order is the run's order; Publish compares stages with &lt; and &gt;.
        /// </summary>
        private enum RunStage
        {
            Preparing,
            Staging,
            Compressing,
            Transferring,
            Finishing,
            Terminal
        }

        public BackupProgressOrchestrator(Guid jobId, Action<JobProgressEvent>? publishProgress)
        {
            _jobId = jobId;
            _publishProgress = publishProgress;
        }

        public int CurrentPercent
        {
            get
            {
                lock (_sync)
                {
                    return _currentPercent;
                }
            }
        }

        /// <summary>
        /// Fixed at 5 percent; only the message is carried over from the arguments.
        /// </summary>
        public void ReportInitialization(string message, long itemCount)
        {
            Publish(RunStage.Preparing, RunStage.Preparing, "Preparing", 5, message, null, 0, 0, 0, null, true);
        }

        public void ReportDiscoveryProgress(int processedSources, int totalSources, string source, long plannedSourceBytes)
        {
            // Spreads scanning over 5–8 percent. For example, 2 of 4 sources gives 5 + (int)(6.0 /
            // 4) = 6. Math.Max keeps a total of zero from dividing by zero.
            var percent = 5 + (int)(3.0 * processedSources / Math.Max(1, totalSources));
            Publish(RunStage.Preparing, RunStage.Preparing, "Preparing", percent,
                $"Scanning source {processedSources} of {totalSources}", source, 0, plannedSourceBytes, 0, null, true);
        }

        public void ReportStagingStarted(long totalBytes, long sourceBytes)
        {
            Publish(RunStage.Staging, RunStage.Staging, "Staging", 8, "Copying source files to the staging area", null, totalBytes, sourceBytes, 0, null, true);
        }

        public void ReportStagingProgress(long transferredBytes, long totalBytes, string currentItem, long sourceBytes, double throughputBytesPerSecond, double? estimatedSecondsRemaining)
        {
            PublishProgress(RunStage.Staging, "Staging", 8, 30, transferredBytes, totalBytes, "Copying files to the staging area",
                currentItem, sourceBytes, throughputBytesPerSecond, estimatedSecondsRemaining, null);
        }

        public void ReportStagingCompleted(long totalBytes, long sourceBytes)
        {
            // Moves the run into Compressing while still labelled Staging, so any staging progress
            // that arrives late is dropped.
            Publish(RunStage.Staging, RunStage.Compressing, "Staging", 30, "Staging completed", null, totalBytes, sourceBytes, 0, null, true);
        }

        public void ReportCompressionStarted(bool encrypted, long sourceBytes)
        {
            Publish(RunStage.Compressing, RunStage.Compressing, "Compressing", 30,
                encrypted ? "Creating AES-256 encrypted ZIP archive" : "Creating ZIP archive", null, 0, sourceBytes, 0, null, true);
        }

        public void ReportCompressionProgress(long processedBytes, long totalBytes, string currentItem, long sourceBytes, double throughputBytesPerSecond, double? estimatedSecondsRemaining)
        {
            PublishProgress(RunStage.Compressing, "Compressing", 30, 58, processedBytes, totalBytes, "Compressing files",
                currentItem, sourceBytes, throughputBytesPerSecond, estimatedSecondsRemaining, null);
        }

        public void ReportCompressionSkipped(long sourceBytes)
        {
            lock (_sync)
            {
                _compressionSkipped = true;
            }

            // Jumps straight to Transferring at 58 percent under the label Preparing; no
            // compression reports are published after this.
            Publish(RunStage.Compressing, RunStage.Transferring, "Preparing", 58,
                "Compression skipped; files are transferred as they are", null, sourceBytes, sourceBytes, 0, null, true);
        }

        public void ReportCompressionCompleted(long finalTransferSize, long sourceBytes)
        {
            bool skipped;
            lock (_sync)
            {
                skipped = _compressionSkipped;
            }

            // After a skip there is no archive to report, so nothing is published.
            if (skipped)
                return;

            Publish(RunStage.Compressing, RunStage.Transferring, "Compression", 58, "Compression completed", null, finalTransferSize, sourceBytes, 0, null, true);
        }

        public void ReportUploadStarted(string message, long totalBytes, long sourceBytes)
        {
            Publish(RunStage.Transferring, RunStage.Transferring, "Uploading", 60, message, null, totalBytes, sourceBytes, 0, null, true);
        }

        /// <summary>Byte progress of the copy or upload to the destination (BackupTransferService).</summary>
        public void ReportTransferProgress(long transferredBytes, long totalBytes, string? currentItem, long sourceBytes, double throughputBytesPerSecond, double? estimatedSecondsRemaining, string? statusMessage, bool? appendToLiveLog = null)
        {
            // Transfer bytes fill 60–90 percent. For example, 500 of 1000 bytes gives 60 +
            // round(30 × 0.5) = 75. A blank status falls back to the default text.
            PublishProgress(RunStage.Transferring, "Uploading", 60, 90, transferredBytes, totalBytes,
                string.IsNullOrWhiteSpace(statusMessage) ? "Transferring backup to the destination" : statusMessage,
                currentItem, sourceBytes, throughputBytesPerSecond, estimatedSecondsRemaining, appendToLiveLog);
        }

        public void ReportTransferRetry(string message, long totalBytes, long sourceBytes)
        {
            // The 60 passed here never lowers percent because Publish keeps the maximum; a retry
            // only changes the phase label and the message.
            Publish(RunStage.Transferring, RunStage.Transferring, "Retrying", 60, message, null, totalBytes, sourceBytes, 0, null, true);
        }

        public void ReportUploadCompleted(long totalBytes, long sourceBytes, string message)
        {
            // Moving into Finishing drops any transfer progress that arrives later.
            Publish(RunStage.Transferring, RunStage.Finishing, "Uploading", 90, message, null, totalBytes, sourceBytes, 0, null, true);
        }

        public void ReportRetention(string summary, long totalBytes, long sourceBytes)
        {
            Publish(RunStage.Finishing, RunStage.Finishing, "Retention", 95, summary, null, totalBytes, sourceBytes, 0, null, true);
        }

        public void ReportFinalizing(long totalBytes, long sourceBytes)
        {
            // Passes false, so this line is never added to the live log.
            Publish(RunStage.Finishing, RunStage.Finishing, "Finalizing", 98, "Finalizing backup", null, totalBytes, sourceBytes, 0, null, false);
        }

        public void ReportCompleted(long totalBytes, long sourceBytes)
        {
            // Terminal ends the run; Publish drops every report after this one.
            Publish(RunStage.Finishing, RunStage.Terminal, "Completed", 100, "Backup completed successfully", null, totalBytes, sourceBytes, 0, null, true);
        }

        /// <summary>Ends the run with the given status ("Failed", "Deferred", "License", "Cancelled") as phase.</summary>
        public void ReportTerminal(string status, string message, long totalBytes, long sourceBytes)
        {
            // Stage Preparing paired with Terminal passes Publish's guard from any stage except
            // Terminal itself. The 0 percent leaves the current percent unchanged.
            Publish(RunStage.Preparing, RunStage.Terminal, status, 0, message, null, totalBytes, sourceBytes, 0, null, true);
        }

        private void PublishProgress(RunStage stage, string phase, int startPercent, int endPercent, long doneBytes, long totalBytes, string message,
            string? currentItem, long sourceBytes, double throughputBytesPerSecond, double? estimatedSecondsRemaining, bool? appendToLiveLog)
        {
            // A total of zero gives ratio 0, so the start percent. Done bytes above the total are
            // clamped to the end percent.
            var ratio = totalBytes > 0 ? Math.Clamp((double)doneBytes / totalBytes, 0.0, 1.0) : 0.0;
            var percent = startPercent + (int)Math.Round((endPercent - startPercent) * ratio);
            Publish(stage, stage, phase, percent, message, currentItem, totalBytes, sourceBytes, throughputBytesPerSecond, estimatedSecondsRemaining, appendToLiveLog);
        }

        /// <param name="stage">Stage the report belongs to; reports of a stage already left are dropped.</param>
        /// <param name="nextStage">Stage the run is in after this report.</param>
        /// <param name="appendToLiveLog">True/false as given; null lets this class throttle live-log lines.</param>
        private void Publish(RunStage stage, RunStage nextStage, string phase, int percent, string message, string? currentItem,
            long totalBytes, long sourceBytes, double throughputBytesPerSecond, double? estimatedSecondsRemaining, bool? appendToLiveLog)
        {
            try
            {
                lock (_sync)
                {
                    // The first report already in Terminal ends publishing. A report from an
                    // earlier stage is dropped unless it ends the run; && binds tighter than ||.
                    if (_stage == RunStage.Terminal || stage < _stage && nextStage != RunStage.Terminal)
                        return;

                    // Any move forward restarts the throttle, so the new phase's first throttled
                    // report reaches the live log.
                    if (stage > _stage || nextStage > _stage)
                    {
                        // A new phase starts its own live-log throttling.
                        _lastLiveLogAtSeconds = -LiveLogIntervalSeconds;
                        _lastLiveLogPercent = -LiveLogPercentStep;
                    }

                    _stage = nextStage;
                    // Out-of-range input is clamped to 0–100, and the published percent never
                    // drops below an earlier one.
                    _currentPercent = Math.Max(_currentPercent, Math.Clamp(percent, 0, 100));

                    var nowSeconds = _clock.Elapsed.TotalSeconds;
                    // An explicit true or false is used as given and leaves the throttle state
                    // untouched. Only null lets the time and percent steps decide.
                    var append = appendToLiveLog ??
                        (nowSeconds - _lastLiveLogAtSeconds >= LiveLogIntervalSeconds || _currentPercent >= _lastLiveLogPercent + LiveLogPercentStep);
                    if (append && appendToLiveLog == null)
                    {
                        _lastLiveLogAtSeconds = nowSeconds;
                        _lastLiveLogPercent = _currentPercent;
                    }

                    // The callback runs inside the lock, so events reach it in the same order
                    // their state changes were applied.
                    _publishProgress?.Invoke(new JobProgressEvent
                    {
                        JobId = _jobId,
                        Phase = phase,
                        Percent = _currentPercent,
                        Message = message ?? string.Empty,
                        CurrentItem = currentItem ?? string.Empty,
                        TotalSizeBytes = totalBytes,
                        SourceSizeBytes = sourceBytes,
                        ThroughputBytesPerSecond = throughputBytesPerSecond,
                        EstimatedSecondsRemaining = estimatedSecondsRemaining,
                        AppendToLiveLog = append
                    });
                }
            }
            catch (Exception ex)
            {
                // Exceptions, including those from the callback, are logged here and never reach
                // the caller of a report method.
                LoggingProvider.LogException(ex, "BackupProgressOrchestrator.Publish:" + phase);
            }
        }
    }
}
