/*
 * Combines byte progress from several concurrently transferred files into one total and passes
 * throttled snapshots to a callback. Report clamps each file's count, turns its rise over the
 * previous high-water mark into a delta added to the shared total, and asks ShouldPublish whether
 * to emit. Only after that are throughput, ETA and percentage computed and ShouldAppendToLiveLog
 * consulted, so live-log checkpoints are judged only on published snapshots. Each gate keeps its
 * own state under its own lock. The two snapshot classes carry results for file transfers and for
 * compression.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace ElbeVex.Service;

internal sealed class FileTransferProgressAggregator
{
    private const double MinimumPublishIntervalSeconds = 0.35;
    /// <summary>
    /// A live-log flag is allowed once at least this many seconds have passed since the last
    /// flagged snapshot.
    /// </summary>
    private const double MinimumLiveLogIntervalSeconds = 8;
    /// <summary>
    /// A live-log flag is also allowed once the percentage has risen by this many points since the
    /// last logged value.
    /// </summary>
    private const int MinimumLiveLogPercentIncrement = 10;

    private readonly long _totalBytes;
    private readonly Action<FileTransferProgressSnapshot> _onProgress;
    /// <summary>
    /// Keyed by full path, ignoring case. Item-change checks compare only file names, so two
    /// same-named files in different folders do not count as a change of item.
    /// </summary>
    private readonly ConcurrentDictionary<string, long> _lastReportedBytesByFile = new(StringComparer.OrdinalIgnoreCase);
    private readonly Stopwatch _stopwatch = Stopwatch.StartNew();
    private readonly object _publishLock = new();
    private readonly object _liveLogLock = new();
    private long _transferredBytes;
    private long _lastPublishedBytes = -1;
    private double _lastPublishedAtSeconds = -1;
    private string? _lastPublishedItem;
    private double _lastLiveLogAtSeconds = -1;
    private int _lastLiveLogPercent = -1;
    private string? _lastLiveLogItem;

    public FileTransferProgressAggregator(long totalBytes, Action<FileTransferProgressSnapshot> onProgress)
    {
        _totalBytes = Math.Max(0L, totalBytes);
        _onProgress = onProgress ?? throw new ArgumentNullException(nameof(onProgress));
    }

    public void Report(string? filePath, long fileBytesTransferred, long fileTotalBytes)
    {
        // A null path is tracked as the empty string, so all path-less reports share one mark.
        string normalizedFilePath = filePath ?? string.Empty;
        long normalizedTotalBytes = Math.Max(0L, fileTotalBytes);
        // Clamped to 0..file total, with negative totals treated as 0. A drop below the stored
        // mark adds nothing.
        long clampedBytesTransferred = Math.Min(normalizedTotalBytes, Math.Max(0L, fileBytesTransferred));

        _lastReportedBytesByFile.TryGetValue(normalizedFilePath, out long previousBytes);
        if (clampedBytesTransferred > previousBytes)
        {
            _lastReportedBytesByFile[normalizedFilePath] = clampedBytesTransferred;
        }

        long deltaBytes = Math.Max(0L, clampedBytesTransferred - previousBytes);
        if (deltaBytes > 0)
        {
            Interlocked.Add(ref _transferredBytes, deltaBytes);
        }

        // Capped at the overall total, so a sum that runs past it still reports as exactly
        // complete.
        long transferredBytes = Math.Min(_totalBytes, Interlocked.Read(ref _transferredBytes));
        string currentItem = Path.GetFileName(normalizedFilePath);
        double nowSeconds = Math.Max(0.001, _stopwatch.Elapsed.TotalSeconds);
        if (!ShouldPublish(currentItem, transferredBytes, nowSeconds))
        {
            return;
        }

        // Computed only after the publish gate passes, so suppressed reports skip telemetry work.
        double throughputBytesPerSecond = CalculateThroughputBytesPerSecond(transferredBytes);
        double? estimatedSecondsRemaining = CalculateEstimatedSecondsRemaining(transferredBytes, throughputBytesPerSecond, _totalBytes);
        int percentComplete = CalculatePercentComplete(transferredBytes, _totalBytes);
        bool appendToLiveLog = ShouldAppendToLiveLog(currentItem, percentComplete, transferredBytes, nowSeconds);
        _onProgress(new FileTransferProgressSnapshot(transferredBytes, _totalBytes, currentItem, throughputBytesPerSecond, estimatedSecondsRemaining, appendToLiveLog));
    }

    /// <summary>
    /// Emits on the first report, on reaching the total, on a change of file name (ignoring case),
    /// or after 0.35 s when bytes have advanced. There is no completed flag here, so finality
    /// depends only on the byte total being positive and reached.
    /// </summary>
    private bool ShouldPublish(string currentItem, long transferredBytes, double nowSeconds)
    {
        lock (_publishLock)
        {
            bool publishInitialSnapshot = _lastPublishedBytes < 0;
            bool publishFinalSnapshot = _totalBytes > 0 && transferredBytes >= _totalBytes;
            bool publishItemChange = !string.Equals(_lastPublishedItem, currentItem, StringComparison.OrdinalIgnoreCase);
            bool publishCadenceReached = publishInitialSnapshot || (nowSeconds - _lastPublishedAtSeconds) >= MinimumPublishIntervalSeconds;
            bool publishAdvance = transferredBytes > _lastPublishedBytes;

            if (!publishFinalSnapshot && !publishItemChange && (!publishCadenceReached || !publishAdvance))
            {
                return false;
            }

            _lastPublishedBytes = transferredBytes;
            _lastPublishedAtSeconds = nowSeconds;
            _lastPublishedItem = currentItem;
            return true;
        }
    }

    /// <summary>
    /// Flags a snapshot for the live log on the first call, on completion, on a new item, after a
    /// rise of at least 10 points, or after 8 s. Example: after logging at 20 percent, later
    /// published snapshots at 27 and 29 percent are not flagged unless 8 s pass or the item
    /// changes, while one at 30 percent is.
    /// </summary>
    private bool ShouldAppendToLiveLog(string currentItem, int percentComplete, long transferredBytes, double nowSeconds)
    {
        lock (_liveLogLock)
        {
            bool isFirstSample = _lastLiveLogAtSeconds < 0;
            bool isCompletedSnapshot = _totalBytes > 0 && transferredBytes >= _totalBytes;
            bool itemChanged = !string.Equals(_lastLiveLogItem, currentItem, StringComparison.OrdinalIgnoreCase);
            bool percentageCheckpointReached = _lastLiveLogPercent < 0 || percentComplete >= (_lastLiveLogPercent + MinimumLiveLogPercentIncrement);
            bool timeCheckpointReached = isFirstSample || (nowSeconds - _lastLiveLogAtSeconds) >= MinimumLiveLogIntervalSeconds;

            if (!isCompletedSnapshot && !itemChanged && !percentageCheckpointReached && !timeCheckpointReached)
            {
                return false;
            }

            _lastLiveLogAtSeconds = nowSeconds;
            // Max keeps the stored percentage from falling, so later checkpoints are measured from
            // the highest value logged.
            _lastLiveLogPercent = Math.Max(_lastLiveLogPercent, percentComplete);
            _lastLiveLogItem = currentItem;
            return true;
        }
    }

    private double CalculateThroughputBytesPerSecond(long transferredBytes)
    {
        // Reads the stopwatch again rather than reusing nowSeconds, so the rate uses a slightly
        // later time.
        double totalElapsed = Math.Max(0.001, _stopwatch.Elapsed.TotalSeconds);
        return transferredBytes <= 0 ? 0 : transferredBytes / totalElapsed;
    }

    private static double? CalculateEstimatedSecondsRemaining(long transferredBytes, double throughputBytesPerSecond, long totalBytes)
    {
        if (totalBytes <= 0 || transferredBytes >= totalBytes || throughputBytesPerSecond <= 0)
        {
            return null;
        }

        long remainingBytes = Math.Max(0L, totalBytes - transferredBytes);
        return remainingBytes / throughputBytesPerSecond;
    }

    /// <summary>
    /// The ratio is clamped to 0..1 and rounded half away from zero: 25 of 1,000 bytes is 2.5
    /// percent and shows as 3. A zero total gives 0.
    /// </summary>
    private static int CalculatePercentComplete(long transferredBytes, long totalBytes)
    {
        if (totalBytes <= 0)
        {
            return 0;
        }

        double ratio = (double)transferredBytes / totalBytes;
        return (int)Math.Round(Math.Clamp(ratio, 0.0, 1.0) * 100.0, MidpointRounding.AwayFromZero);
    }
}

/// <summary>
/// Holds one published file-transfer state. AppendToLiveLog tells the consumer whether this
/// snapshot also passed the live-log checkpoints.
/// </summary>
internal sealed class FileTransferProgressSnapshot
{
    public FileTransferProgressSnapshot(long transferredBytes, long totalBytes, string currentItem, double throughputBytesPerSecond, double? estimatedSecondsRemaining, bool appendToLiveLog)
    {
        TransferredBytes = transferredBytes;
        TotalBytes = totalBytes;
        CurrentItem = currentItem;
        ThroughputBytesPerSecond = throughputBytesPerSecond;
        EstimatedSecondsRemaining = estimatedSecondsRemaining;
        AppendToLiveLog = appendToLiveLog;
    }

    public long TransferredBytes { get; }
    public long TotalBytes { get; }
    public string CurrentItem { get; }
    public double ThroughputBytesPerSecond { get; }
    public double? EstimatedSecondsRemaining { get; }
    public bool AppendToLiveLog { get; }
}

/// <summary>
/// Progress values produced during archive creation; ProcessedBytes counts uncompressed input bytes
/// read so far.
/// </summary>
internal sealed class CompressionProgressSnapshot
{
    public CompressionProgressSnapshot(long processedBytes, long totalBytes, string currentItem, double throughputBytesPerSecond, double? estimatedSecondsRemaining)
    {
        ProcessedBytes = processedBytes;
        TotalBytes = totalBytes;
        CurrentItem = currentItem;
        ThroughputBytesPerSecond = throughputBytesPerSecond;
        EstimatedSecondsRemaining = estimatedSecondsRemaining;
    }

    public long ProcessedBytes { get; }
    public long TotalBytes { get; }
    public string CurrentItem { get; }
    public double ThroughputBytesPerSecond { get; }
    public double? EstimatedSecondsRemaining { get; }
}
