/*
 * Runs backup jobs on their schedules as a hosted background loop. At startup it marks jobs left
 * mid-run as deferred, runs a staging cleanup and waits three minutes. After that it wakes once a
 * minute to run the stale-staging cleanup when due and probe cloud reachability. It then asks
 * ShouldRunJob which enabled jobs to start. A static registry of job ids stops a job from being
 * triggered twice, and a static one-slot semaphore makes triggered jobs run one at a time.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ElbeVex.Core;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using System.Runtime.Versioning;

namespace ElbeVex.Service
{
    [SupportedOSPlatform("windows")]
    public class BackupSchedulerService : BackgroundService
    {
        private readonly ILogger<BackupSchedulerService> _logger;
        private readonly BackupOrchestrator _backupManager;
        private readonly Func<ProviderType, string, ICloudStorageService> _serviceFactory;
        private readonly StagingCleanupService _stagingCleanupService;

        // Concurrency State Tracking
        private static readonly SemaphoreSlim _jobSemaphore = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Used as a set of job ids that are claimed, whether waiting for the semaphore or running;
        /// the byte value is ignored.
        /// </summary>
        private static readonly ConcurrentDictionary<Guid, byte> _activeJobRegistry = new ConcurrentDictionary<Guid, byte>();

        /// <summary>
        /// Set only when a loop finds no cloud provider reachable while cloud jobs exist, so the
        /// next reachable loop can trigger an immediate retry of failed or deferred jobs.
        /// </summary>
        private bool _wasNetworkDown = false;
        /// <summary>
        /// MinValue makes the periodic cleanup due on the first loop if the startup cleanup failed.
        /// </summary>
        private DateTime _lastStaleCleanupUtc = DateTime.MinValue;

        public BackupSchedulerService(
            ILogger<BackupSchedulerService> logger,
            BackupOrchestrator backupManager,
            Func<ProviderType, string, ICloudStorageService> serviceFactory,
            StagingCleanupService stagingCleanupService)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _backupManager = backupManager ?? throw new ArgumentNullException(nameof(backupManager));
            _serviceFactory = serviceFactory ?? throw new ArgumentNullException(nameof(serviceFactory));
            _stagingCleanupService = stagingCleanupService ?? throw new ArgumentNullException(nameof(stagingCleanupService));
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            _logger.LogInformation("🚀 Backup Scheduler Service is starting...");
            RecoverInterruptedJobsOnStartup();
            await RunStartupCleanupAsync(stoppingToken);

            // Startup delay prevents write contention during the boot phase
            await Task.Delay(TimeSpan.FromMinutes(3), stoppingToken);

            while (!stoppingToken.IsCancellationRequested)
            {
                try
                {
                    // Cancellation rethrown from the cleanup is caught below, and the delay at the
                    // end of the loop then throws on the cancelled token, which ends ExecuteAsync.
                    await RunPeriodicCleanupIfDueAsync(stoppingToken);

                    // Local time, because schedule run times are compared as local times of day.
                    var now = DateTime.Now;
                    var allJobs = _backupManager.GetJobs();
                    var enabledJobs = allJobs.Where(j => j.IsEnabled).ToList();

                    bool isAnyCloudReachable = await IsAnyCloudReachableAsync(enabledJobs);
                    // True for only one loop after an outage.
                    bool networkJustRestored = isAnyCloudReachable && _wasNetworkDown;

                    if (networkJustRestored)
                    {
                        _logger.LogInformation("🌐 Cloud reachability restored. Triggering recovery pulse.");
                        _wasNetworkDown = false;
                    }
                    else if (!isAnyCloudReachable && enabledJobs.Any(j => j.ProviderType != ProviderType.LocalNetwork))
                    {
                        _wasNetworkDown = true;
                    }

                    foreach (var job in enabledJobs)
                    {
                        bool isReady = await CheckProviderReadiness(job);

                        if (ShouldRunJob(job, now, isReady, networkJustRestored))
                        {
                            // Is this specific job already tagged as running by a thread?
                            if (!_activeJobRegistry.TryAdd(job.JobId, 0))
                            {
                                continue; // Skip if another thread already holds it
                            }

                            _logger.LogInformation("⏰ Triggering backup: {JobName}", job.Name);

                            // The loop does not await this task; the registry entry stays in place
                            // until the finally block, so later loops skip the job while it is
                            // queued or running.
                            _ = Task.Run(async () =>
                            {
                                bool lockAcquired = false;
                                try
                                {
                                    await _jobSemaphore.WaitAsync(stoppingToken);
                                    lockAcquired = true;

                                    await RunScheduledJobAsync(job);
                                }
                                catch (Exception ex)
                                {
                                    _logger.LogError(ex, "Error executing job {JobName}", job.Name);
                                }
                                finally
                                {
                                    // Strip the active tag out of the ConcurrentDictionary safely
                                    _activeJobRegistry.TryRemove(job.JobId, out _);
                                    // If WaitAsync was cancelled, no slot was taken, so releasing
                                    // here would raise the semaphore count above one.
                                    if (lockAcquired) _jobSemaphore.Release();
                                }
                            }, stoppingToken);

                            // Pacing delay to avoid rapid succession cascades
                            await Task.Delay(TimeSpan.FromSeconds(2), stoppingToken);
                        }
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Error in Scheduler Loop.");
                }

                // Outside the try, so a cancelled token ends the service here instead of being
                // logged as a loop error.
                await Task.Delay(TimeSpan.FromMinutes(1), stoppingToken);
            }
        }

        /// <summary>
        /// No job can be running in this process at startup, so any status that reads as in
        /// progress is left over from an interrupted run. It is rewritten to a status containing
        /// "Deferred", which ShouldRunJob retries once the provider is ready.
        /// </summary>
        private void RecoverInterruptedJobsOnStartup()
        {
            try
            {
                var jobs = _backupManager.GetJobs();
                int recoveredCount = 0;

                foreach (var job in jobs)
                {
                    if (job == null || string.IsNullOrWhiteSpace(job.Status)) continue;

                    string statusSnapshot = job.Status;

                    if (IsTransientExecutionState(statusSnapshot))
                    {
                        _logger.LogWarning("Recovering interrupted job on startup. Job={JobName}, PreviousStatus={Status}",
                            job.Name,
                            statusSnapshot);

                        _backupManager.UpdateJobStatus(
                            job.JobId.ToString(),
                            "Deferred - Service Restarted",
                            null,
                            "Previous run was interrupted by service restart.");

                        recoveredCount++;
                    }
                }

                if (recoveredCount > 0)
                {
                    _logger.LogWarning("Recovered {Count} interrupted job(s) on service startup.", recoveredCount);
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Failed to reconcile interrupted jobs on startup.");
            }
        }

        private async Task RunStartupCleanupAsync(CancellationToken stoppingToken)
        {
            try
            {
                await _stagingCleanupService.CleanupStartupOrphansAsync(stoppingToken);
                // Set only on success, so a failed startup cleanup leaves the periodic cleanup due
                // at once.
                _lastStaleCleanupUtc = DateTime.UtcNow;
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Startup staging cleanup failed.");
            }
        }

        private async Task RunPeriodicCleanupIfDueAsync(CancellationToken stoppingToken)
        {
            // Runs at most every six hours after a success; after a failure the timestamp is
            // unchanged, so the cleanup is tried again on the next minute's loop.
            if (DateTime.UtcNow - _lastStaleCleanupUtc < TimeSpan.FromHours(6))
                return;

            try
            {
                await _stagingCleanupService.CleanupStaleStagingAsync(stoppingToken);
                _lastStaleCleanupUtc = DateTime.UtcNow;
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Periodic staging cleanup failed.");
            }
        }

        // As the App's Run Now: the job's own encryption settings, with its stored password for Aes256Zip.
        private Task RunScheduledJobAsync(BackupJob job)
        {
            var encrypted = job.EnableBackupEncryption && job.ArchiveEncryptionMode == BackupEncryptionMode.Aes256Zip;
            return _backupManager.ExecuteJobById(job.JobId.ToString(), null, job.EnableBackupEncryption, job.ArchiveEncryptionMode,
                encrypted ? EncryptionHelper.DecryptFromBase64(job.ArchivePasswordEncrypted!) : null);
        }

        /// <summary>
        /// Matches substrings without regard to case, so any status text containing one of these
        /// words counts as in progress.
        /// </summary>
        private static bool IsTransientExecutionState(string status)
        {
            if (string.IsNullOrWhiteSpace(status)) return false;
            return status.Contains("Preparing", StringComparison.OrdinalIgnoreCase)
                || status.Contains("Snapshot", StringComparison.OrdinalIgnoreCase)
                || status.Contains("Transferring", StringComparison.OrdinalIgnoreCase)
                || status.Contains("Uploading", StringComparison.OrdinalIgnoreCase)
                || status.Contains("Compressing", StringComparison.OrdinalIgnoreCase)
                || status.Contains("Staging", StringComparison.OrdinalIgnoreCase)
                || status.Contains("Cancelling", StringComparison.OrdinalIgnoreCase)
                || status.Contains("Running", StringComparison.OrdinalIgnoreCase);
        }

        private async Task<bool> IsAnyCloudReachableAsync(List<BackupJob> enabledJobs)
        {
            // Probes jobs in order and stops at the first ready provider. It returns false when no
            // cloud jobs exist.
            var cloudJobs = enabledJobs.Where(j => j.ProviderType != ProviderType.LocalNetwork).ToList();
            if (!cloudJobs.Any()) return false;

            foreach (var job in cloudJobs)
            {
                try
                {
                    if (await CheckProviderReadiness(job)) return true;
                }
                catch { }
            }
            return false;
        }

        private async Task<bool> CheckProviderReadiness(BackupJob job)
        {
            // Local network targets are always treated as ready, so they are never deferred while
            // waiting for the cloud.
            if (job.ProviderType == ProviderType.LocalNetwork) return true;

            try
            {
                var storage = _serviceFactory(job.ProviderType, job.CloudAccountId);
                return await storage.IsReadyAsync();
            }
            catch (Exception checkEx)
            {
                _logger.LogDebug(checkEx,
                    "Provider readiness check failed. Job={JobName}, Provider={Provider}, CloudAccountId={CloudAccountId}",
                    job.Name,
                    job.ProviderType,
                    string.IsNullOrWhiteSpace(job.CloudAccountId) ? "(none)" : job.CloudAccountId);
                return false;
            }
        }

        /// <summary>
        /// Decides whether a job should start on this loop. A job is considered only if it has
        /// missed its last scheduled occurrence or its status contains "Failed" or "Deferred" (a
        /// case-sensitive match). For example, with a daily 02:00 run at 08:00 and a last success
        /// yesterday at 02:05, the last occurrence is today at 02:00. The job is then pending, and
        /// it starts if the provider is ready and it has not been attempted since 02:00.
        /// </summary>
        private bool ShouldRunJob(BackupJob job, DateTime now, bool isReady, bool networkJustRestored)
        {
            if (job.Schedule == null) return false;

            // A job that is already running is not due again.
            if (_activeJobRegistry.ContainsKey(job.JobId)) return false;

            var scheduledToday = DateTime.Today.Add(job.Schedule.RunTime.TimeOfDay);
            var lastScheduledOccurrence = GetLastScheduledOccurrence(job, now, scheduledToday);

            var lastSuccessful = job.LastRunTime ?? DateTime.MinValue;
            var lastAttempt = job.LastAttemptTime ?? DateTime.MinValue;

            bool pendingScheduledRun = lastSuccessful < lastScheduledOccurrence;
            bool isFailed = job.Status?.Contains("Failed") ?? false;
            bool isDeferred = job.Status?.Contains("Deferred") ?? false;

            if (!pendingScheduledRun && !isFailed && !isDeferred) return false;

            if (pendingScheduledRun)
            {
                // A pending run older than two days for daily jobs, or four days for other
                // frequencies, is marked skipped instead of run.
                var ageLimit = job.Schedule.Frequency == "Daily"
                    ? TimeSpan.FromDays(2)
                    : TimeSpan.FromDays(4);

                if (now - lastScheduledOccurrence > ageLimit)
                {
                    _backupManager.UpdateJobStatus(job.JobId.ToString(), "Skipped (Too Old)", now);
                    return false;
                }
            }

            if (!isReady)
            {
                if (pendingScheduledRun || isFailed)
                {
                    // Already-deferred jobs are not rewritten, so an outage does not produce a
                    // status update on every loop.
                    if (!isDeferred)
                    {
                        _backupManager.UpdateJobStatus(job.JobId.ToString(), "Deferred - Waiting for Cloud", null, "Provider unreachable.");
                    }
                }
                return false;
            }

            // isDue starts a pending run once per occurrence. Failed or deferred jobs start at
            // once when the network returns, and otherwise every 29 minutes after the last
            // attempt.
            bool isDue = lastAttempt < lastScheduledOccurrence;
            bool triggerNetworkRecovery = networkJustRestored && (isFailed || isDeferred);
            bool triggerRetry = (isFailed || isDeferred) && ((now - lastAttempt) >= TimeSpan.FromMinutes(29));

            return isDue || triggerNetworkRecovery || triggerRetry;
        }

        /// <summary>
        /// Daily jobs use today's run time if it has passed, otherwise yesterday's.
        /// </summary>
        private DateTime GetLastScheduledOccurrence(BackupJob job, DateTime now, DateTime scheduledToday)
        {
            if (job.Schedule!.Frequency == "Daily")
            {
                return now >= scheduledToday ? scheduledToday : scheduledToday.AddDays(-1);
            }
            else
            {
                // Uses the list of weekdays when it has entries, otherwise the single DayOfWeek.
                var daysToTest = (job.Schedule.DaysOfWeekList != null && job.Schedule.DaysOfWeekList.Any())
                    ? job.Schedule.DaysOfWeekList
                    : new List<DayOfWeek> { job.Schedule.DayOfWeek };

                // Walks back from today's run time and returns the first listed day whose time has
                // passed. For example, on a Monday at 08:00 with a Monday 09:00 schedule, offset 0
                // is still ahead, and offset 7 gives the previous Monday at 09:00.
                for (int i = 0; i <= 7; i++)
                {
                    var checkDate = scheduledToday.AddDays(-i);
                    if (daysToTest.Contains(checkDate.DayOfWeek) && now >= checkDate)
                    {
                        return checkDate;
                    }
                }
                // Eight offsets cover every weekday, including today's one week earlier, so this
                // line is reached only when the list holds no value that matches a weekday.
                return scheduledToday;
            }
        }
    }
}
