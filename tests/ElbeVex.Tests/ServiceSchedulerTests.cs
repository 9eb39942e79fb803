/*
 * Tests BackupSchedulerService resolved from ServiceEngineHost's provider. It checks startup
 * recovery of an interrupted job and removal of a leftover staging folder. It also checks the
 * private ShouldRunJob decision, called through reflection with a fixed time and a cloud-readiness
 * flag.
 */
using System.Reflection;
using ElbeVex.Core;
using ElbeVex.Service;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

namespace ElbeVex.Tests
{
    /// <summary>
    /// Being in the ServiceHost collection makes these tests run serially with the other tests in
    /// that collection.
    /// </summary>
    [Collection("ServiceHost")]
    public class ServiceSchedulerTests
    {
        [Fact]
        public async Task StartupRecoversInterruptedJobAndRemovesOrphanedStaging()
        {
            using var host = new ServiceEngineHost();
            var job = host.AddJob("Interrupted");
            // A status left mid-cancel marks a run that was stopped partway through.
            job.Status = "Cancelling...";
            host.Jobs.AddOrUpdateJob(job);
            // A staging folder named with a random job id and an old timestamp, holding a Data
            // folder that no run owns; Parent gives the run folder itself.
            var orphan = Directory.CreateDirectory(Path.Combine(host.StagingRoot, $"{Guid.NewGuid()}_2020-01-01_000000_000", "Data")).Parent!.FullName;

            var scheduler = host.Provider.GetRequiredService<BackupSchedulerService>();
            await scheduler.StartAsync(CancellationToken.None);
            // ExecuteAsync runs in the background; both steps come before its first delay.
            for (var i = 0; i < 100 && (Directory.Exists(orphan) || host.Stored(job).Status == "Cancelling..."); i++)
                await Task.Delay(100);
            // Stopping is needed because ExecuteAsync keeps looping after recovery.
            await scheduler.StopAsync(CancellationToken.None);

            Assert.Equal("Deferred - Service Restarted", host.Stored(job).Status);
            Assert.False(Directory.Exists(orphan));
        }

        [Fact]
        public void DailyJobPastItsTimeIsDueDeferredWhenOfflineAndOldWeeklyRunIsSkipped()
        {
            using var host = new ServiceEngineHost();
            var scheduler = host.Provider.GetRequiredService<BackupSchedulerService>();
            var shouldRun = typeof(BackupSchedulerService).GetMethod("ShouldRunJob", BindingFlags.NonPublic | BindingFlags.Instance)!;
            var now = DateTime.Now;
            // Passes the freshly stored copy, the same fixed time on every call and the given
            // readiness, so each decision reads what the previous step saved.
            bool Decide(BackupJob j, bool ready) => (bool)shouldRun.Invoke(scheduler, new object[] { host.Stored(j), now, ready, false })!;

            var job = host.AddJob("Daily");
            job.Schedule = new BackupSchedule { Frequency = "Daily", RunTime = now.AddHours(-1) };
            job.LastRunTime = now.AddDays(-2);
            host.Jobs.AddOrUpdateJob(job);
            // Daily run time an hour ago and last run two days back, so the job is due when the
            // cloud is ready.
            Assert.True(Decide(job, true));
            // With readiness false the same job is not started, and the decision writes the
            // deferral into the stored status.
            Assert.False(Decide(job, false));
            Assert.Equal("Deferred - Waiting for Cloud", host.Stored(job).Status);

            job.Status = "Success";
            job.LastRunTime = now;
            host.Jobs.AddOrUpdateJob(job);
            // A last run at the fixed time means today's slot has already run, so the job is not
            // due.
            Assert.False(Decide(job, true));

            // Weekly on the weekday of five days ago with the last run twelve days back: that slot
            // was missed, and the job is marked skipped instead of running late.
            job.Schedule = new BackupSchedule { Frequency = "Weekly", RunTime = now.AddHours(-1), DaysOfWeekList = { now.AddDays(-5).DayOfWeek } };
            job.LastRunTime = now.AddDays(-12);
            host.Jobs.AddOrUpdateJob(job);
            Assert.False(Decide(job, true));
            Assert.Equal("Skipped (Too Old)", host.Stored(job).Status);
        }
    }
}
