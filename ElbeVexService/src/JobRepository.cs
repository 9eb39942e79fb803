/*
 * Persists backup jobs as indented JSON in a single file. Lock objects are keyed by full path,
 * ignoring case, and held statically, so repository instances for the same file serialize with one
 * another within a process. LoadJobs tolerates a missing, empty or unreadable file by returning an
 * empty list. MutateJobs reads strictly, applies a change and writes it back under one lock, and
 * AddOrUpdateJob and DeleteJob build on it. Every write goes to a temporary file that then
 * replaces the target.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElbeVex.Core;
using Newtonsoft.Json;

namespace ElbeVex.Service
{
    /// <summary>
    /// Stores the backup jobs in jobs.json. Every read-modify-write runs under one lock per file,
    /// so the scheduler, manual runs and pipe commands can change jobs at the same time.
    /// </summary>
    public class JobRepository
    {
        /// <summary>
        /// Static so separate instances share a lock; it only coordinates threads of this process.
        /// </summary>
        private static readonly ConcurrentDictionary<string, object> FileLocks = new(StringComparer.OrdinalIgnoreCase);

        private readonly string _filePath;
        private readonly object _sync;

        public JobRepository(string filePath)
        {
            if (string.IsNullOrWhiteSpace(filePath))
                throw new ArgumentException("Jobs file path is required.", nameof(filePath));

            // The full path makes different spellings of the same relative path share a single
            // lock.
            _filePath = Path.GetFullPath(filePath);
            _sync = FileLocks.GetOrAdd(_filePath, _ => new object());
        }

        public List<BackupJob> LoadJobs()
        {
            lock (_sync)
            {
                // A read error is logged and yields an empty list.
                return ReadJobs(tolerateUnreadableFile: true);
            }
        }

        /// <summary>
        /// Replaces the whole file with the given list; changes based on the current contents
        /// should go through MutateJobs, which reads and writes under a single lock.
        /// </summary>
        public void SaveJobs(List<BackupJob> jobs)
        {
            lock (_sync)
            {
                WriteJobs(jobs);
            }
        }

        public void MutateJobs(Action<List<BackupJob>> mutate)
        {
            if (mutate == null) throw new ArgumentNullException(nameof(mutate));

            lock (_sync)
            {
                // An unreadable file throws here, so it is never overwritten with a partial list.
                var jobs = ReadJobs(tolerateUnreadableFile: false);
                // If mutate throws, nothing is written.
                mutate(jobs);
                WriteJobs(jobs);
            }
        }

        public void AddOrUpdateJob(BackupJob job)
        {
            if (job == null) throw new ArgumentNullException(nameof(job));

            MutateJobs(jobs =>
            {
                // Jobs match by JobId; an existing job is replaced in place, keeping its position.
                var index = jobs.FindIndex(j => j.JobId == job.JobId);
                if (index >= 0)
                    jobs[index] = job;
                else
                    jobs.Add(job);
            });
        }

        public void DeleteJob(string jobId)
        {
            // Compares each JobId's string form to the trimmed id, ignoring case; the file is
            // rewritten even when no job matches.
            MutateJobs(jobs => jobs.RemoveAll(j => j.JobId.ToString().Equals((jobId ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase)));
        }

        private List<BackupJob> ReadJobs(bool tolerateUnreadableFile)
        {
            try
            {
                if (!File.Exists(_filePath))
                    return new List<BackupJob>();

                var json = File.ReadAllText(_filePath);
                if (string.IsNullOrWhiteSpace(json))
                    return new List<BackupJob>();

                var jobs = JsonConvert.DeserializeObject<List<BackupJob>>(json) ?? new List<BackupJob>();
                // Null entries in the JSON array are dropped.
                return jobs.Where(j => j != null).ToList();
            }
            catch (Exception ex) when (tolerateUnreadableFile)
            {
                LoggingProvider.LogException(ex, "JobRepository.LoadJobs:" + _filePath);
                return new List<BackupJob>();
            }
        }

        private void WriteJobs(List<BackupJob> jobs)
        {
            var directory = Path.GetDirectoryName(_filePath);
            if (!string.IsNullOrWhiteSpace(directory))
                Directory.CreateDirectory(directory);

            // Write a temporary file first so a crash never leaves half a jobs.json behind.
            var tempPath = _filePath + ".tmp";
            File.WriteAllText(tempPath, JsonConvert.SerializeObject(jobs ?? new List<BackupJob>(), Formatting.Indented));
            // The temporary file replaces jobs.json with overwrite; a leftover temporary file is
            // simply overwritten on the next write.
            File.Move(tempPath, _filePath, overwrite: true);
        }
    }
}
