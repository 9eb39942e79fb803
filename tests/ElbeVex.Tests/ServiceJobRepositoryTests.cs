/*
 * Checks that JobRepository keeps every change when many instances rewrite the same jobs.json at
 * once. It then checks that DeleteJob takes an upper-case id string and leaves the file with no
 * jobs.
 */
using ElbeVex.Core;
using ElbeVex.Service;
using Xunit;

namespace ElbeVex.Tests
{
    public class ServiceJobRepositoryTests
    {
        [Fact]
        public async Task ConcurrentMutationsFromSeveralInstancesAreAllKept()
        {
            // Scheduler, manual run and pipe each change jobs.json at the same time.
            var path = Path.Combine(Path.GetTempPath(), "elbevex-jobs-" + Guid.NewGuid().ToString("N") + ".json");
            var job = new BackupJob { JobId = Guid.NewGuid(), Name = "J" };
            new JobRepository(path).AddOrUpdateJob(job);

            // Forty tasks each build their own repository and increment RetryCount once, so a
            // final count of 40 shows that no concurrent read-modify-write was lost.
            await Task.WhenAll(Enumerable.Range(0, 40).Select(i => Task.Run(() =>
                new JobRepository(path).MutateJobs(jobs => jobs.Single().RetryCount++))));

            Assert.Equal(40, new JobRepository(path).LoadJobs().Single().RetryCount);
            // The id is passed upper-cased, so the empty load that follows shows the delete
            // matched it regardless of case.
            new JobRepository(path).DeleteJob(job.JobId.ToString().ToUpperInvariant());
            Assert.Empty(new JobRepository(path).LoadJobs());
            File.Delete(path);
        }
    }
}
