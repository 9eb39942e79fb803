/*
 * Keeps track of what each backup run puts into the staging area and removes it afterwards. A run
 * calls CreateRunContext, then TrackVssSnapshot and TrackLegacyVssLink as it works, then
 * CleanupRunAsync. Snapshot ids are also appended to a manifest file inside the run folder. This
 * lets the orphan passes, at startup or after 24 hours, delete snapshots of folders that no
 * registered context owns, such as folders left by a crash. Failed deletions are logged and leave
 * their entries in place for a later pass.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;

namespace ElbeVex.Service
{
    /// <summary>
    /// Owns the staging area: one folder per run, the VSS snapshots and links taken for it, and the
    /// removal of folders left behind by runs that did not finish.
    /// </summary>
    public class StagingCleanupService
    {
        private const string SnapshotManifestFileName = "vss_snapshots.txt";
        /// <summary>
        /// Used only by CleanupStaleStagingAsync. A folder whose last write time is less than 24
        /// hours old is left alone by that pass.
        /// </summary>
        private static readonly TimeSpan StaleAge = TimeSpan.FromHours(24);

        private readonly ILogger<StagingCleanupService> _logger;
        private readonly VssSnapshotService _vssSnapshotService;
        /// <summary>
        /// Keys are the full paths normalized by the context, compared ignoring case as Windows
        /// paths are. Orphan scans skip every folder listed here, so a running backup's folder is
        /// never removed under it.
        /// </summary>
        private readonly ConcurrentDictionary<string, StagingRunCleanupContext> _activeRuns = new(StringComparer.OrdinalIgnoreCase);

        public StagingCleanupService(ILogger<StagingCleanupService> logger, VssSnapshotService vssSnapshotService)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _vssSnapshotService = vssSnapshotService ?? throw new ArgumentNullException(nameof(vssSnapshotService));
        }

        /// <summary>Local folder that holds one sub-folder per run. Not shared with users: it holds copies of their files.</summary>
        public string StagingRoot { get; } = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex", "Staging");

        /// <summary>
        /// A second context for the same path replaces the first in the map. The first context can
        /// still be cleaned with its own lists.
        /// </summary>
        public StagingRunCleanupContext CreateRunContext(string stagingPath)
        {
            var context = new StagingRunCleanupContext(stagingPath);
            _activeRuns[context.StagingPath] = context;
            return context;
        }

        public void TrackVssSnapshot(StagingRunCleanupContext context, string snapshotId, string volumeRoot)
        {
            // The in-memory entry is added first, so CleanupRunAsync still deletes the snapshot
            // even if writing the manifest fails.
            context.AddSnapshot(snapshotId, volumeRoot);
            try
            {
                // Persisted so a snapshot of a crashed run can still be deleted at the next start.
                Directory.CreateDirectory(context.StagingPath);
                // One id per line, appended; the orphan pass reads the lines back and skips blank
                // ones.
                File.AppendAllText(Path.Combine(context.StagingPath, SnapshotManifestFileName), snapshotId + Environment.NewLine);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Could not record VSS snapshot {SnapshotId} for {StagingPath}.", snapshotId, context.StagingPath);
            }
        }

        public void TrackLegacyVssLink(StagingRunCleanupContext context, string linkPath)
        {
            // Links are kept only in memory. After a crash the orphan pass finds them by their
            // VSS_* folder name instead.
            context.AddLink(linkPath);
        }

        /// <summary>Removes links, snapshots and the run folder. Best effort: logs and never throws.</summary>
        public Task CleanupRunAsync(StagingRunCleanupContext context, CancellationToken cancellationToken)
        {
            try
            {
                // Links go first, then the snapshots they may point into, then the folder. Only
                // items that were actually removed are dropped from the context, so calling this
                // again retries just the rest.
                foreach (var link in context.GetLinks())
                {
                    if (TryDeleteLink(link))
                        context.RemoveLink(link);
                }

                foreach (var snapshot in context.GetSnapshots())
                {
                    if (TryDeleteSnapshot(snapshot.SnapshotId, snapshot.VolumeRoot))
                        context.RemoveSnapshot(snapshot.SnapshotId);
                }

                // The context stays registered if the folder could not be removed or a snapshot
                // remains. Orphan scans therefore keep skipping that folder until this method
                // succeeds on a later call.
                if (TryDeleteDirectory(context.StagingPath) && context.GetSnapshots().Count == 0)
                    _activeRuns.TryRemove(context.StagingPath, out _);
            }
            catch (Exception ex)
            {
                // A null context also ends here, as a logged warning, because GetLinks is called
                // on it inside the try.
                _logger.LogWarning(ex, "Staging cleanup failed for {StagingPath}.", context?.StagingPath);
            }

            // All work is synchronous and the cancellation token is not consulted; the returned
            // task is already complete.
            return Task.CompletedTask;
        }

        public Task CleanupStartupOrphansAsync(CancellationToken cancellationToken)
        {
            // With no age limit, every folder not registered in this process counts as an orphan.
            return CleanupOrphansAsync(null, cancellationToken);
        }

        public Task CleanupStaleStagingAsync(CancellationToken cancellationToken)
        {
            return CleanupOrphansAsync(StaleAge, cancellationToken);
        }

        private Task CleanupOrphansAsync(TimeSpan? minimumAge, CancellationToken cancellationToken)
        {
            if (!Directory.Exists(StagingRoot))
                return Task.CompletedTask;

            var removed = 0;
            foreach (var runFolder in Directory.GetDirectories(StagingRoot))
            {
                cancellationToken.ThrowIfCancellationRequested();
                // The folder path is normalized the same way as the context keys so that the
                // lookup matches.
                if (_activeRuns.ContainsKey(Path.GetFullPath(runFolder)))
                    continue;

                // For example, a folder last written 10 hours ago is skipped (10 h < 24 h), while
                // one written 30 hours ago is processed.
                if (minimumAge.HasValue && DateTime.UtcNow - Directory.GetLastWriteTimeUtc(runFolder) < minimumAge.Value)
                    continue;

                var manifest = Path.Combine(runFolder, SnapshotManifestFileName);
                var snapshotsDeleted = true;
                if (File.Exists(manifest))
                {
                    // The manifest stores no volume root, so an empty string is passed; it only
                    // appears in the warning.
                    foreach (var snapshotId in File.ReadAllLines(manifest).Where(line => !string.IsNullOrWhiteSpace(line)))
                        snapshotsDeleted &= TryDeleteSnapshot(snapshotId.Trim(), string.Empty);
                }

                foreach (var link in Directory.GetDirectories(runFolder, "VSS_*"))
                    TryDeleteLink(link);

                // Keep the manifest while a snapshot could not be deleted, so the next pass retries it.
                if (snapshotsDeleted && TryDeleteDirectory(runFolder))
                    removed++;
            }

            if (removed > 0)
                _logger.LogInformation("Removed {Count} orphaned staging folder(s) from {StagingRoot}.", removed, StagingRoot);

            return Task.CompletedTask;
        }

        private bool TryDeleteSnapshot(string snapshotId, string volumeRoot)
        {
            // VSS exists only on Windows, so elsewhere a snapshot counts as deleted and cleanup
            // goes on.
            if (!OperatingSystem.IsWindows())
                return true;

            var deleted = _vssSnapshotService.DeleteSnapshot(snapshotId);
            if (!deleted)
                _logger.LogWarning("VSS snapshot {SnapshotId} ({VolumeRoot}) could not be deleted.", snapshotId, volumeRoot);

            return deleted;
        }

        private bool TryDeleteLink(string linkPath)
        {
            try
            {
                // Deleted as a link, never recursively, so nothing inside the snapshot is touched.
                var link = new DirectoryInfo(linkPath);
                // Exists is false for a link whose target, such as a deleted snapshot, is gone. A
                // non-null LinkTarget still identifies it as a link. A path that is neither counts
                // as removed.
                if (link.Exists || link.LinkTarget != null)
                    link.Delete(recursive: false);
                return true;
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Could not remove VSS link {LinkPath}.", linkPath);
                return false;
            }
        }

        private bool TryDeleteDirectory(string path)
        {
            // Tries three times, sleeping 500 ms and then 1000 ms on the calling thread between
            // attempts, for files still held open. The third failure is logged as a warning and
            // gives false. A folder that does not exist counts as success.
            for (var attempt = 1; attempt <= 3; attempt++)
            {
                try
                {
                    if (Directory.Exists(path))
                        Directory.Delete(path, recursive: true);
                    return true;
                }
                catch (Exception ex) when (attempt < 3)
                {
                    _logger.LogDebug(ex, "Staging folder {Path} is still in use; retrying removal.", path);
                    Thread.Sleep(500 * attempt);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "Could not remove staging folder {Path}.", path);
                }
            }

            return false;
        }
    }

    /// <summary>What one run put into the staging area and must be removed again.</summary>
    public sealed class StagingRunCleanupContext
    {
        /// <summary>
        /// One lock guards both lists. The Get methods return copies, so callers can loop over them
        /// while the Remove methods change the originals.
        /// </summary>
        private readonly object _sync = new();
        private readonly List<(string SnapshotId, string VolumeRoot)> _snapshots = new();
        private readonly List<string> _links = new();

        internal StagingRunCleanupContext(string stagingPath)
        {
            // Normalized so it matches the full paths the orphan scan compares against the map.
            StagingPath = Path.GetFullPath(stagingPath);
        }

        public string StagingPath { get; }

        internal void AddSnapshot(string snapshotId, string volumeRoot)
        {
            lock (_sync) _snapshots.Add((snapshotId, volumeRoot));
        }

        internal void RemoveSnapshot(string snapshotId)
        {
            // Removes every entry with this id, including duplicates added by repeated tracking.
            lock (_sync) _snapshots.RemoveAll(s => s.SnapshotId == snapshotId);
        }

        internal List<(string SnapshotId, string VolumeRoot)> GetSnapshots()
        {
            lock (_sync) return _snapshots.ToList();
        }

        internal void AddLink(string linkPath)
        {
            lock (_sync) _links.Add(linkPath);
        }

        internal void RemoveLink(string linkPath)
        {
            // List.Remove drops only the first matching path, so a link tracked twice needs two
            // removals.
            lock (_sync) _links.Remove(linkPath);
        }

        internal List<string> GetLinks()
        {
            lock (_sync) return _links.ToList();
        }
    }
}
