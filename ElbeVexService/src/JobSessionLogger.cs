/*
 * Writes a plain-text log for a single backup run and keeps its most recent lines in memory. The
 * constructor opens a new file with a unique name and writes a header. The Set/Log methods add
 * timestamped lines and update counters. Dispose writes a summary from those counters and closes
 * the file. Every line passes through WriteLine, which holds one lock around the in-memory tail,
 * the counters and the writer. If the file cannot be opened or written, logging continues in
 * memory only.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using ElbeVex.Core;
using Microsoft.Extensions.Logging.Abstractions;

namespace ElbeVex.Service
{
    /// <summary>
    /// Writes one session log per backup run to {CommonApplicationData}\ElbeVex\BackupSessions\*.txt,
    /// which the App's Logs page lists and reads while the run may still be writing.
    /// Never throws: a log that cannot be written must not change the outcome of a backup.
    /// </summary>
    public sealed class JobSessionLogger : IDisposable
    {
        /// <summary>
        /// The tail that GetRecentExcerpt reads; when a 201st line is added, the oldest line is
        /// dropped.
        /// </summary>
        private const int RecentLineCapacity = 200;

        public static readonly string SessionDirectory = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex", "BackupSessions");

        /// <summary>
        /// Guards the tail queue, the counters, _status, _writer and _disposed, because the log can
        /// be called from several threads during a run.
        /// </summary>
        private readonly object _sync = new();
        private readonly Queue<string> _recentLines = new();
        private readonly DateTime _startedAt = DateTime.Now;
        private StreamWriter? _writer;
        /// <summary>
        /// Stays in the summary written by Dispose unless SetStatus is given non-blank text.
        /// </summary>
        private string _status = "INCOMPLETE";
        private int _copiedFiles;
        private int _failedFiles;
        private long _copiedBytes;
        private long _totalSize;
        private bool _disposed;

        public JobSessionLogger(string jobName)
        {
            var name = string.IsNullOrWhiteSpace(jobName) ? "Backup" : jobName.Trim();
            try
            {
                SecureServiceDirectoryProvisioner.EnsureDirectoryWithAccess(SessionDirectory, NullLogger.Instance, "backup session log folder");
                var invalidChars = Path.GetInvalidFileNameChars();
                // Each character the platform forbids in file names becomes '_', so "Docs/Photos"
                // becomes "Docs_Photos".
                var safeName = new string(name.Select(ch => invalidChars.Contains(ch) ? '_' : ch).ToArray());
                var baseName = $"{_startedAt:yyyy-MM-dd_HH-mm-ss}_{safeName}";

                // The first attempt is "<stamp>_<name>.txt", then "<stamp>_<name>_2.txt", and so
                // on. At attempt 100, or on an IOException for a path that does not exist, the
                // filter lets the exception reach the outer catch.
                for (var attempt = 1; _writer == null; attempt++)
                {
                    var path = Path.Combine(SessionDirectory, attempt == 1 ? baseName + ".txt" : $"{baseName}_{attempt}.txt");
                    try
                    {
                        // CreateNew never overwrites an earlier log. The share flags let the log
                        // be read, and even deleted, while this writer holds it open.
                        var stream = new FileStream(path, FileMode.CreateNew, FileAccess.Write, FileShare.ReadWrite | FileShare.Delete);
                        // AutoFlush puts each line on disk as soon as it is written, so a reader
                        // sees a run that is still going.
                        _writer = new StreamWriter(stream, new UTF8Encoding(false)) { AutoFlush = true };
                    }
                    catch (IOException) when (attempt < 100 && File.Exists(path))
                    {
                        // Another run of this job started in the same second.
                    }
                }
            }
            catch (Exception ex)
            {
                // The writer stays null here, so later lines are kept only in the in-memory tail.
                LoggingProvider.LogException(ex, "JobSessionLogger.Create:" + name);
            }

            WriteLine($"ElbeVex backup session - Job: {name}");
            WriteLine($"Started: {_startedAt:yyyy-MM-dd HH:mm:ss} on {Environment.MachineName}");
        }

        public void SetCompressionMode(bool isZip)
        {
            WriteLine("Mode: " + (isZip ? "ZIP archive" : "Folder copy (no compression)"));
        }

        public void LogStep(string step)
        {
            WriteLine("STEP: " + step);
        }

        public void LogGeneralFailure(string message)
        {
            WriteLine("ERROR: " + message);
        }

        public void SetStatus(string status)
        {
            lock (_sync)
            {
                // Blank text keeps the previous status, but the STATUS line is still written with
                // that text.
                _status = string.IsNullOrWhiteSpace(status) ? _status : status;
            }

            WriteLine("STATUS: " + status);
        }

        public void LogFileAction(string path, bool success, long size, string? error)
        {
            lock (_sync)
            {
                // Only successful files add their size, so copied bytes can differ from the backup
                // size set in SetTotalSize.
                if (success)
                {
                    _copiedFiles++;
                    _copiedBytes += size;
                }
                else
                {
                    _failedFiles++;
                }
            }

            WriteLine(success
                ? $"COPIED: {path} ({size:N0} bytes)"
                : $"FAILED: {path} - {(string.IsNullOrWhiteSpace(error) ? "Unknown error" : error)}");
        }

        public void SetTotalSize(long bytes)
        {
            lock (_sync)
            {
                // Each call replaces the earlier value; Dispose repeats it only when it is above
                // zero.
                _totalSize = bytes;
            }

            WriteLine($"Backup size: {bytes:N0} bytes");
        }

        public void MarkDestinationTransferSuccessful(bool isLocalDestination)
        {
            WriteLine(isLocalDestination
                ? "DESTINATION: Backup copied to the local / network destination."
                : "DESTINATION: Backup uploaded to cloud storage.");
        }

        public void LogRetentionResult(RetentionExecutionResult result)
        {
            if (result == null)
                return;

            WriteLine("RETENTION: " + result.ToSummary());
            foreach (var message in result.Messages)
            {
                WriteLine("RETENTION: " + message);
            }
        }

        public string GetRecentExcerpt(int maxLines)
        {
            lock (_sync)
            {
                // With 200 lines held, maxLines 50 skips 150 lines and returns the last 50. A
                // maxLines of 500 skips none, and a negative maxLines skips all, giving "".
                return string.Join(Environment.NewLine, _recentLines.Skip(Math.Max(0, _recentLines.Count - Math.Max(0, maxLines))));
            }
        }

        public void Dispose()
        {
            string status;
            int copiedFiles, failedFiles;
            long copiedBytes, totalSize;
            // The counters are copied under the lock so the summary lines agree with each other.
            // The lock is released before writing because WriteLine takes it for each line.
            lock (_sync)
            {
                // A second Dispose returns here and writes no second summary.
                if (_disposed)
                    return;

                status = _status;
                copiedFiles = _copiedFiles;
                failedFiles = _failedFiles;
                copiedBytes = _copiedBytes;
                totalSize = _totalSize;
            }

            var finishedAt = DateTime.Now;
            WriteLine("--------------------------------------------------");
            WriteLine($"Result: {status}");
            WriteLine($"Files copied: {copiedFiles} ({copiedBytes:N0} bytes), files failed: {failedFiles}");
            if (totalSize > 0)
                WriteLine($"Backup size: {totalSize:N0} bytes");
            // "hh" is the hours part of the TimeSpan, so a run of 25 h 30 min shows 01:30:00.
            WriteLine($"Finished: {finishedAt:yyyy-MM-dd HH:mm:ss} (duration {finishedAt - _startedAt:hh\\:mm\\:ss})");

            lock (_sync)
            {
                // The flag is set before the writer is closed, so any later WriteLine returns
                // early instead of touching a closed writer.
                _disposed = true;
                try
                {
                    _writer?.Dispose();
                }
                catch
                {
                    // Closing a log must never fail a backup.
                }

                _writer = null;
            }
        }

        private void WriteLine(string text)
        {
            // The time is taken outside the lock, so a thread that waits for the lock keeps the
            // time at which it asked to write.
            var line = $"[{DateTime.Now:HH:mm:ss}] {text}";
            lock (_sync)
            {
                if (_disposed)
                    return;

                // The line is queued before the file write, so it stays in the tail even when that
                // write fails.
                _recentLines.Enqueue(line);
                while (_recentLines.Count > RecentLineCapacity)
                    _recentLines.Dequeue();

                try
                {
                    _writer?.WriteLine(line);
                }
                catch
                {
                    // Keep the in-memory tail for the failure report even when the file is gone.
                    _writer = null;
                }
            }
        }
    }
}
