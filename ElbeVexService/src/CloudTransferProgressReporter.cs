/*
 * Merges per-file upload progress into one running total and hands throttled snapshots, with
 * throughput and an estimated time remaining, to a single callback. Callers get an IProgress per
 * file from CreateFileProgress. Each report passes through the proxy, which fills in a missing
 * path, into Report. Report turns the file's new high-water mark into a delta added to the shared
 * total, computes telemetry (a whole-run average or, when enabled, a rate over recent samples),
 * and publishes only if ShouldPublish lets the report through. Byte counts and per-file marks are
 * shared between callers, guarded by Interlocked and two locks.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using ElbeVex.Core;

namespace ElbeVex.Service;

internal sealed class CloudTransferProgressReporter
{
    /// <summary>
    /// Samples older than this many seconds, measured from the newest report, are dropped from the
    /// rolling rate.
    /// </summary>
    private const double RollingWindowSeconds = 8;
    /// <summary>
    /// Neither telemetry path gives an ETA until this much time has been observed: the whole run
    /// for the average, the sample span for the rolling rate.
    /// </summary>
    private const double MinimumEtaObservationSeconds = 3;
    private const double MinimumPublishIntervalSeconds = 0.35;

    private readonly long _totalBytes;
    private readonly Action<CloudTransferProgressSnapshot> _onProgress;
    private readonly bool _useRollingTelemetry;
    /// <summary>
    /// Highest byte count seen per file path, compared case-insensitively. Only a rise above it
    /// adds to _uploadedBytes, so repeated or backward reports are never counted twice.
    /// </summary>
    private readonly ConcurrentDictionary<string, long> _lastReportedBytesByFile = new(StringComparer.OrdinalIgnoreCase);
    private readonly Stopwatch _stopwatch = Stopwatch.StartNew();
    private readonly object _sampleLock = new();
    private readonly object _publishLock = new();
    private readonly Queue<TransferSample> _samples = new();
    private long _uploadedBytes;
    /// <summary>
    /// -1 marks that nothing has been published yet, which ShouldPublish treats as a reason to
    /// publish.
    /// </summary>
    private long _lastPublishedBytes = -1;
    private double _lastPublishedAtSeconds = -1;
    private string? _lastPublishedStatusMessage;

    public CloudTransferProgressReporter(long totalBytes, Action<CloudTransferProgressSnapshot> onProgress, bool useRollingTelemetry = false)
    {
        // A negative total is treated as zero, which disables the final-snapshot rule and every
        // ETA.
        _totalBytes = Math.Max(0L, totalBytes);
        _onProgress = onProgress ?? throw new ArgumentNullException(nameof(onProgress));
        _useRollingTelemetry = useRollingTelemetry;
    }

    public IProgress<CloudUploadProgress> CreateFileProgress(string? filePath)
    {
        return new FileUploadProgressProxy(this, filePath);
    }

    private void Report(CloudUploadProgress progress)
    {
        if (progress is null)
        {
            return;
        }

        // Bytes are clamped into 0..file total, and only the file's rise over its last mark is
        // added. Example: reports of 400, then 300, then 900 for one file add 400, nothing, then
        // 500, and the mark stays 400 after the 300 report.
        long clampedBytes = Math.Min(progress.TotalBytes, Math.Max(0L, progress.BytesTransferred));
        _lastReportedBytesByFile.TryGetValue(progress.FilePath, out long lastBytes);
        if (clampedBytes > lastBytes)
        {
            _lastReportedBytesByFile[progress.FilePath] = clampedBytes;
        }

        long deltaBytes = Math.Max(0L, clampedBytes - lastBytes);
        if (deltaBytes > 0)
        {
            Interlocked.Add(ref _uploadedBytes, deltaBytes);
        }

        // The shared sum is capped at the overall total, so a snapshot never shows more uploaded
        // than expected.
        long uploadedBytes = Math.Min(_totalBytes, Interlocked.Read(ref _uploadedBytes));
        string currentItem = Path.GetFileName(progress.FilePath);
        double nowSeconds = Math.Max(0.001, _stopwatch.Elapsed.TotalSeconds);
        // Telemetry runs before the publish check so that every report, published or not, feeds a
        // sample into the rolling window.
        var metrics = CalculateTelemetry(uploadedBytes, nowSeconds);
        if (!ShouldPublish(progress, uploadedBytes, nowSeconds))
        {
            return;
        }

        _onProgress(new CloudTransferProgressSnapshot(uploadedBytes, _totalBytes, currentItem, metrics.ThroughputBytesPerSecond, metrics.EstimatedSecondsRemaining, progress.StatusMessage));
    }

    /// <summary>
    /// Publishes when nothing has been published yet, when the report is final (flagged completed
    /// or total reached), when the status message differs ordinally from the last one published, or
    /// when at least 0.35 s have passed and bytes have advanced. Final reports pass every time, so
    /// repeated completions each publish.
    /// </summary>
    private bool ShouldPublish(CloudUploadProgress progress, long uploadedBytes, double nowSeconds)
    {
        lock (_publishLock)
        {
            bool publishInitialSnapshot = _lastPublishedBytes < 0;
            bool publishFinalSnapshot = progress.IsCompleted || (_totalBytes > 0 && uploadedBytes >= _totalBytes);
            bool publishStatusChange = !string.Equals(_lastPublishedStatusMessage, progress.StatusMessage, StringComparison.Ordinal);
            bool publishCadenceReached = publishInitialSnapshot || (nowSeconds - _lastPublishedAtSeconds) >= MinimumPublishIntervalSeconds;
            bool publishAdvance = uploadedBytes > _lastPublishedBytes;

            if (!publishFinalSnapshot && !publishStatusChange && (!publishCadenceReached || !publishAdvance))
            {
                return false;
            }

            // Recording the published state under the same lock means two concurrent reports
            // cannot both pass on the same cadence slot.
            _lastPublishedBytes = uploadedBytes;
            _lastPublishedAtSeconds = nowSeconds;
            _lastPublishedStatusMessage = progress.StatusMessage;
            return true;
        }
    }

    /// <summary>
    /// With rolling telemetry, the rate is the byte growth between the oldest and newest samples in
    /// the window, used only when they span at least 3 s and growth is positive. Otherwise it falls
    /// back to total bytes over total elapsed time. Example: samples at 10 s with 1,000,000 bytes
    /// and at 14 s with 5,000,000 give 1,000,000 B/s, and with a 20,000,000 total the ETA is 15 s.
    /// </summary>
    private TelemetryMetrics CalculateTelemetry(long uploadedBytes, double nowSeconds)
    {
        if (_useRollingTelemetry)
        {
            lock (_sampleLock)
            {
                _samples.Enqueue(new TransferSample(nowSeconds, uploadedBytes));
                while (_samples.Count > 0 && (nowSeconds - _samples.Peek().ElapsedSeconds) > RollingWindowSeconds)
                {
                    _samples.Dequeue();
                }

                if (_samples.Count >= 2)
                {
                    TransferSample first = _samples.Peek();
                    TransferSample last = _samples.Last();
                    double elapsedWindow = Math.Max(0.001, last.ElapsedSeconds - first.ElapsedSeconds);
                    long bytesWindow = Math.Max(0L, last.TransferredBytes - first.TransferredBytes);
                    if (bytesWindow > 0 && elapsedWindow >= MinimumEtaObservationSeconds)
                    {
                        double rollingThroughput = bytesWindow / elapsedWindow;
                        return new TelemetryMetrics(rollingThroughput, CalculateEstimatedSecondsRemaining(uploadedBytes, rollingThroughput));
                    }
                }
            }
        }

        double totalElapsed = Math.Max(0.001, nowSeconds);
        double throughputBytesPerSecond = uploadedBytes <= 0 ? 0 : uploadedBytes / totalElapsed;
        // The average path withholds the ETA during the first 3 seconds of runtime, as well as
        // when the total is zero, already reached, or the rate is zero.
        double? estimatedSecondsRemaining = (_totalBytes <= 0 || uploadedBytes >= _totalBytes || throughputBytesPerSecond <= 0 || nowSeconds < MinimumEtaObservationSeconds)
            ? null
            : CalculateEstimatedSecondsRemaining(uploadedBytes, throughputBytesPerSecond);

        return new TelemetryMetrics(throughputBytesPerSecond, estimatedSecondsRemaining);
    }

    private double? CalculateEstimatedSecondsRemaining(long uploadedBytes, double throughputBytesPerSecond)
    {
        if (_totalBytes <= 0 || uploadedBytes >= _totalBytes || throughputBytesPerSecond <= 0)
        {
            return null;
        }

        long remainingBytes = Math.Max(0L, _totalBytes - uploadedBytes);
        return remainingBytes / throughputBytesPerSecond;
    }

    /// <summary>
    /// Binds a file path to reports that arrive without one, then forwards a rebuilt progress value
    /// to the owner. The substituted path is an empty string when the proxy was created with null,
    /// so Report always receives a non-null path.
    /// </summary>
    private sealed class FileUploadProgressProxy : IProgress<CloudUploadProgress>
    {
        private readonly CloudTransferProgressReporter _owner;
        private readonly string _filePath;

        public FileUploadProgressProxy(CloudTransferProgressReporter owner, string? filePath)
        {
            _owner = owner;
            _filePath = filePath ?? string.Empty;
        }

        public void Report(CloudUploadProgress value)
        {
            if (value is null)
            {
                return;
            }

            string resolvedPath = string.IsNullOrWhiteSpace(value.FilePath) ? _filePath : value.FilePath;
            _owner.Report(new CloudUploadProgress(resolvedPath, value.TotalBytes, value.BytesTransferred, value.IsCompleted, value.StatusMessage));
        }
    }

    private readonly record struct TelemetryMetrics(double ThroughputBytesPerSecond, double? EstimatedSecondsRemaining);
    private readonly record struct TransferSample(double ElapsedSeconds, long TransferredBytes);
}

/// <summary>
/// Immutable values handed to the progress callback; UploadedBytes is already capped at TotalBytes.
/// </summary>
internal sealed class CloudTransferProgressSnapshot
{
    public CloudTransferProgressSnapshot(long uploadedBytes, long totalBytes, string currentItem, double throughputBytesPerSecond, double? estimatedSecondsRemaining, string? statusMessage)
    {
        UploadedBytes = uploadedBytes;
        TotalBytes = totalBytes;
        CurrentItem = currentItem;
        ThroughputBytesPerSecond = throughputBytesPerSecond;
        EstimatedSecondsRemaining = estimatedSecondsRemaining;
        StatusMessage = statusMessage;
    }

    public long UploadedBytes { get; }
    public long TotalBytes { get; }
    public string CurrentItem { get; }
    public double ThroughputBytesPerSecond { get; }
    public double? EstimatedSecondsRemaining { get; }
    public string? StatusMessage { get; }
}
