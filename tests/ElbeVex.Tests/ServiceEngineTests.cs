/*
 * Runs the Service's backup pipeline end to end through ServiceEngineHost. The host registers the
 * Service's classes in a dependency injection container, using the shared machine data folder and
 * a temporary work folder. Each test makes source folders and a job, runs it through
 * BackupOrchestrator or the scheduler's private trigger method, then checks the completion and
 * progress events, stored job, session log, destination and staging root. LicenseFilesKept
 * snapshots the licence files first so Dispose can undo the trial the host writes. All hosts share
 * one folder and process-wide environment variables, so the tests sit in the ServiceHost
 * collection.
 */
using System.Reflection;
using ElbeVex.Core;
using ElbeVex.Service;
using ElbeVex.Stubs;
using ICSharpCode.SharpZipLib.Zip;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

namespace ElbeVex.Tests
{
    /// <summary>The licence files of the real data folder as found; Dispose puts them back.</summary>
    internal sealed class LicenseFilesKept : IDisposable
    {
        /// <summary>
        /// Maps each licence file's full path to its bytes, or to null when the file is absent.
        /// Being a field initializer, it takes the snapshot as soon as the object is built.
        /// </summary>
        private readonly Dictionary<string, byte[]?> _found = new[] { "trial.details", "license.key", "license.details" }
            .Select(name => Path.Combine(ServiceEngineHost.DataFolder, name)).ToDictionary(path => path, path => File.Exists(path) ? File.ReadAllBytes(path) : null);

        /// <summary>
        /// Rewrites each file that existed and deletes each file that did not, so files the tests
        /// created are removed as well.
        /// </summary>
        public void Dispose() { foreach (var (path, bytes) in _found) if (bytes != null) File.WriteAllBytes(path, bytes); else File.Delete(path); }
    }

    /// <summary>The Service's classes joined as Program.cs registers them, on the real data folder.</summary>
    internal sealed class ServiceEngineHost : IDisposable
    {
        /// <summary>
        /// Static, so the licence snapshot, the host and the tests all resolve the same folder
        /// under the common application data directory.
        /// </summary>
        public static readonly string DataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex");
        public readonly string WorkFolder = Path.Combine(Path.GetTempPath(), "elbevex-svc-" + Guid.NewGuid().ToString("N"));
        public readonly ServiceProvider Provider;
        /// <summary>
        /// Initialized as a field, so it captures the licence files before the constructor deletes
        /// the key and writes the trial.
        /// </summary>
        private readonly LicenseFilesKept _licenseFiles = new();

        /// <summary>
        /// trialStartedDaysAgo sets the start date written to trial.details. A value of 0 means a
        /// trial begun today, and 8 is what the licence test uses to reach an expired trial.
        /// </summary>
        public ServiceEngineHost(int trialStartedDaysAgo = 0)
        {
            // Failure reports go by mail: point them at this machine, where nothing listens on port 9.
            Environment.SetEnvironmentVariable("ELBEVEX_SMTP_HOST", "127.0.0.1");
            // These variables are process-wide, so they remain set after the host is disposed and
            // every later host sees the latest values.
            Environment.SetEnvironmentVariable("ELBEVEX_SMTP_PORT", "9");
            Directory.CreateDirectory(DataFolder);
            Directory.CreateDirectory(WorkFolder);
            // With the key removed, the licence check falls back to the trial written next.
            File.Delete(Path.Combine(DataFolder, "license.key"));
            // As the App's LicenseService.StartTrial writes it.
            File.WriteAllText(Path.Combine(DataFolder, "trial.details"), DateTime.Now.AddDays(-trialStartedDaysAgo).ToString("yyyy-MM-dd"));

            var services = new ServiceCollection();
            services.AddLogging();
            // Registered as ready-built instances with explicit paths, so every consumer gets the
            // same JobRepository and LicenseService, both on the data folder.
            services.AddSingleton(new JobRepository(Path.Combine(DataFolder, "jobs.json")));
            services.AddSingleton(new LicenseService(Path.Combine(DataFolder, "license.key"), Path.Combine(DataFolder, "license.details"), Path.Combine(DataFolder, "trial.details")));
            services.AddSingleton<StagingService>();
            services.AddSingleton<VssSnapshotService>();
            services.AddSingleton<StagingCleanupService>();
            services.AddSingleton<CompressionService>();
            services.AddSingleton<TransferRetryPolicy>();
            services.AddSingleton<BackupTransferService>();
            services.AddSingleton<BackupExecutionEngine>();
            // The cloud service factory always throws NotSupportedException, so any run that asks
            // for a cloud provider fails. Jobs built by AddJob use LocalNetwork.
            services.AddSingleton<Func<ProviderType, string, ICloudStorageService>>(_ => (p, id) => throw new NotSupportedException());
            services.AddSingleton<BackupOrchestrator>();
            services.AddSingleton<BackupSchedulerService>();
            Provider = services.BuildServiceProvider();
        }

        public BackupOrchestrator Orchestrator => Provider.GetRequiredService<BackupOrchestrator>();
        public JobRepository Jobs => Provider.GetRequiredService<JobRepository>();
        public string StagingRoot => Provider.GetRequiredService<StagingCleanupService>().StagingRoot;

        public string Dest => Path.Combine(WorkFolder, "dest");

        /// <summary>
        /// Creates a folder under the work folder and writes each named file with text naming its
        /// folder and file. For example, MakeFolder("Docs", "a.txt") writes "content of
        /// Docs/a.txt", which the tests later compare against.
        /// </summary>
        public string MakeFolder(string relative, params string[] files)
        {
            var folder = Path.Combine(WorkFolder, relative);
            Directory.CreateDirectory(folder);
            foreach (var file in files)
                File.WriteAllText(Path.Combine(folder, file), "content of " + relative + "/" + file);
            return folder;
        }

        /// <summary>
        /// Replaces the whole saved job list with this one job: local, uncompressed, keeping 7 days
        /// and targeting Dest. Tests that change the returned object must call AddOrUpdateJob to
        /// persist the change.
        /// </summary>
        public BackupJob AddJob(string name, params string[] sources)
        {
            var job = new BackupJob
            {
                JobId = Guid.NewGuid(), Name = name, Status = "Idle", IsEnabled = true, ProviderType = ProviderType.LocalNetwork,
                LocalFolderPath = Dest, SourcePaths = sources.ToList(), CompressionMode = BackupCompressionMode.None, RetentionDays = 7
            };
            Jobs.SaveJobs(new List<BackupJob> { job });
            return job;
        }

        public async Task<JobCompletedEvent> RunAsync(BackupJob job, string? password = null, bool scheduled = false)
        {
            // Reflection reaches the private RunScheduledJobAsync and passes the job as reloaded
            // from the repository. A scheduled run therefore has only the stored fields and must
            // recover any password from them.
            if (scheduled) // As the scheduler's trigger loop starts a due job, with no password handed in.
                await (Task)typeof(BackupSchedulerService).GetMethod("RunScheduledJobAsync", BindingFlags.NonPublic | BindingFlags.Instance)!
                    .Invoke(Provider.GetRequiredService<BackupSchedulerService>(), new object[] { Stored(job) })!;
            else
                await Orchestrator.ExecuteJobById(job.JobId.ToString(), null, password != null,
                    password != null ? BackupEncryptionMode.Aes256Zip : BackupEncryptionMode.None, password);
            // The run must have queued a completion. Reading it here also removes it, so the next
            // RunAsync reads its own completion.
            Assert.True(Orchestrator.TryReadNextCompletion(out var completion));
            return completion;
        }

        public BackupJob Stored(BackupJob job) => Jobs.LoadJobs().Single(j => j.JobId == job.JobId);

        /// <summary>
        /// Expects exactly one session log whose name ends with _ plus the job name. UniqueName
        /// keeps those names apart across tests that share the data folder.
        /// </summary>
        public string SessionLogOf(BackupJob job) => File.ReadAllText(Directory.GetFiles(JobSessionLogger.SessionDirectory, "*_" + job.Name + ".txt").Single());

        /// <summary>
        /// Disposes the container, restores the licence files, then deletes the work folder with
        /// its sources and destination.
        /// </summary>
        public void Dispose()
        {
            Provider.Dispose();
            _licenseFiles.Dispose();
            Directory.Delete(WorkFolder, true);
        }
    }

    [Collection("ServiceHost")]
    public class ServiceEngineTests
    {
        /// <summary>
        /// Appends 8 hex characters of a new GUID, so job names and their session logs don't
        /// collide in the shared data folder.
        /// </summary>
        private static string UniqueName(string prefix) => prefix + "-" + Guid.NewGuid().ToString("N")[..8];

        [Theory]
        [InlineData(BackupCompressionMode.None, null, false)]
        [InlineData(BackupCompressionMode.Zip, null, false)]
        [InlineData(BackupCompressionMode.Zip, "S3cret-pass", false)]
        [InlineData(BackupCompressionMode.Zip, "S3cret-pass", true)]
        public async Task LocalJobWithTwoFoldersAndAFileLandsAtTheDestination(BackupCompressionMode mode, string? password, bool scheduled)
        {
            using var host = new ServiceEngineHost();
            var job = host.AddJob(UniqueName("Local"), host.MakeFolder("Docs", "a.txt", "b.txt"), host.MakeFolder("Pics", "p.txt"),
                Path.Combine(host.MakeFolder("single", "notes.txt"), "notes.txt"));
            job.CompressionMode = mode;
            // Stores the password encrypted on the job. In the scheduled case RunAsync hands no
            // password in, so the run can only get it from here.
            if (password != null) // As the wizard saves an encrypted job.
                (job.EnableBackupEncryption, job.ArchiveEncryptionMode, job.ArchivePasswordEncrypted) = (true, BackupEncryptionMode.Aes256Zip, EncryptionHelper.EncryptToBase64(password));
            host.Jobs.AddOrUpdateJob(job);

            var completion = await host.RunAsync(job, password, scheduled);

            Assert.True(completion.IsSuccess, completion.ErrorMessage);
            var stored = host.Stored(job);
            Assert.Equal("Success", stored.Status);
            Assert.NotNull(stored.LastRunTime);
            // Each folder source keeps its own name as a top-level folder, while the loose file
            // lands at the root. Ordinal sorting makes the comparison independent of listing
            // order.
            var expected = new[] { "Docs/a.txt", "Docs/b.txt", "Pics/p.txt", "notes.txt" };
            if (mode == BackupCompressionMode.None)
            {
                // An uncompressed run leaves exactly one run folder, and its name ends with _ plus
                // the job name.
                var runFolder = Directory.GetDirectories(host.Dest).Single();
                Assert.EndsWith("_" + job.Name, runFolder);
                Assert.Equal(expected, Directory.GetFiles(runFolder, "*", SearchOption.AllDirectories)
                    .Select(f => Path.GetRelativePath(runFolder, f).Replace('\\', '/')).Order(StringComparer.Ordinal));
                Assert.Equal("content of Docs/a.txt", File.ReadAllText(Path.Combine(runFolder, "Docs", "a.txt")));
            }
            else
            {
                // A zipped run leaves exactly one archive whose name ends with _ plus the job name
                // and .zip. The password is null in the unencrypted case.
                using var zip = new ZipFile(Directory.GetFiles(host.Dest, "*_" + job.Name + ".zip").Single()) { Password = password };
                var entries = zip.Cast<ZipEntry>().Where(e => e.IsFile).ToList();
                Assert.Equal(expected, entries.Select(e => e.Name.Replace('\\', '/')).Order(StringComparer.Ordinal));
                // Every entry must have an AESKeySize of 256 when encrypted and 0 when not, so an
                // archive mixing the two fails.
                Assert.All(entries, e => Assert.Equal(password != null ? 256 : 0, e.AESKeySize));
                using var reader = new StreamReader(zip.GetInputStream(entries.Single(e => e.Name.EndsWith("notes.txt"))));
                Assert.Equal("content of single/notes.txt", reader.ReadToEnd());
            }

            // The App's run window recognises success only by this live-log message.
            var events = new List<JobProgressEvent>();
            while (host.Orchestrator.TryReadNextProgress(out var e)) events.Add(e);
            Assert.Equal(("Completed", 100, "Backup completed successfully"), (events[^1].Phase, events[^1].Percent, events[^1].Message));
            Assert.Contains("Result: COMPLETED", host.SessionLogOf(job));
            // Staging folders are named by job id plus a suffix, and none may remain after a
            // successful run.
            Assert.Empty(Directory.GetDirectories(host.StagingRoot, job.JobId + "_*"));
        }

        /// <summary>
        /// Each case gives the phase to cancel in and the percent at which that phase starts.
        /// Waiting until progress is past that percent makes sure the run is inside the phase, not
        /// just entering it.
        /// </summary>
        [Theory]
        [InlineData(BackupCompressionMode.None, "Staging", 8)]
        [InlineData(BackupCompressionMode.Zip, "Compressing", 30)]
        public async Task CancelDuringARunEndsCancelledAndCleansStaging(BackupCompressionMode mode, string phase, int phaseStartPercent)
        {
            using var host = new ServiceEngineHost();
            var source = host.MakeFolder("big");
            // SetLength makes a 256 MiB file without writing data, large enough that staging or
            // compressing is still running when the cancel arrives.
            using (var big = File.Create(Path.Combine(source, "big.bin"))) big.SetLength(256L * 1024 * 1024);
            var job = host.AddJob(UniqueName("Cancel"), source);
            job.CompressionMode = mode;
            host.Jobs.AddOrUpdateJob(job);

            // Not awaited yet, so progress can be read while the run goes on.
            var run = host.Orchestrator.ExecuteJobById(job.JobId.ToString());
            JobProgressEvent progress;
            // Waits on each progress event until the target phase is past its starting percent.
            do progress = await host.Orchestrator.WaitForNextProgressAsync(CancellationToken.None);
            while (progress.Phase != phase || progress.Percent <= phaseStartPercent);
            Assert.True(host.Orchestrator.CancelJob(job.JobId.ToString()));
            await run;

            Assert.True(host.Orchestrator.TryReadNextCompletion(out var completion));
            Assert.True(completion.IsCancelled, completion.ErrorMessage);
            // A cancelled run is stored with status Cancelled, the message "Cancelled by user."
            // and a retry count of 0.
            Assert.Equal(("Cancelled", "Cancelled by user.", 0), (host.Stored(job).Status, host.Stored(job).LastErrorMessage, host.Stored(job).RetryCount));
            Assert.Empty(Directory.GetDirectories(host.StagingRoot, job.JobId + "_*"));
            // The destination must be absent or empty, so a cancelled run leaves no partial
            // output.
            Assert.False(Directory.Exists(host.Dest) && Directory.EnumerateFileSystemEntries(host.Dest).Any());
        }

        [Fact]
        public async Task TrialPastSevenDaysStopsTheRunAsLicenseExpiredAndMailsSupport()
        {
            // A trial started today lets runs through (every other test here runs on one).
            using var host = new ServiceEngineHost(trialStartedDaysAgo: 8);
            // Port 0 lets the sink take a free port, and it saves each message it receives as a
            // .eml file in mailFolder. Setting the port variable afterwards redirects the host's
            // failure mail to the sink.
            var mailFolder = Path.Combine(host.WorkFolder, "mail");
            using var sink = SmtpSink.Start(0, mailFolder);
            Environment.SetEnvironmentVariable("ELBEVEX_SMTP_PORT", sink.Port.ToString());
            var job = host.AddJob(UniqueName("Licence"), host.MakeFolder("Docs", "a.txt"));

            var completion = await host.RunAsync(job);

            // The expired trial stops the run before anything is copied, so the destination folder
            // is never created.
            Assert.Equal("License Expired", completion.ErrorMessage);
            Assert.Equal("License Expired", host.Stored(job).Status);
            Assert.False(Directory.Exists(host.Dest));
            Assert.Contains(job.Name, File.ReadAllText(Assert.Single(Directory.GetFiles(mailFolder, "*.eml"))));

            // A key saved as the App saves it is seen by the Service; the unreachable licence server cannot confirm it.
            var keyPath = Path.Combine(ServiceEngineHost.DataFolder, "license.key");
            // The key is encrypted with EncryptionHelper.Encrypt and Base64 encoded, and the
            // Service must read it back from that form.
            File.WriteAllText(keyPath, Convert.ToBase64String(EncryptionHelper.Encrypt(System.Text.Encoding.UTF8.GetBytes("ABCD-1234-EFGH-5678"))));
            try
            {
                // The masked form keeps the first four and last four characters of the key with
                // dots between them.
                Assert.Equal("ABCD...5678", host.Provider.GetRequiredService<LicenseService>().GetMaskedSavedLicenseKey());
                await host.RunAsync(job);
                // With a key present but not confirmed, the run ends as Deferred rather than
                // License Expired.
                Assert.Equal("Deferred", host.Stored(job).Status);
            }
            finally
            {
                // Deleted in finally, so a failing assertion leaves no key behind for later tests.
                File.Delete(keyPath);
            }
        }

        [Fact]
        public async Task MissingSourceFailsWithClassifiedMessageAndMissingDestinationFailsInPreflight()
        {
            using var host = new ServiceEngineHost();
            var missing = Path.Combine(host.WorkFolder, "gone");
            // One existing and one missing source. The run must fail as a whole rather than back
            // up only the folder that exists.
            var job = host.AddJob(UniqueName("Missing"), host.MakeFolder("Docs", "a.txt"), missing);

            var completion = await host.RunAsync(job);

            var stored = host.Stored(job);
            Assert.Equal("Failed", stored.Status);
            Assert.Equal(completion.ErrorMessage, stored.LastErrorMessage);
            // The stored message must already be a classifier UserMessage: classifying it again
            // gives back the same text.
            Assert.Equal(BackupFailureClassifier.ClassifyMessage(stored.LastErrorMessage).UserMessage, stored.LastErrorMessage);
            Assert.Contains($"FAILED: {missing} - Source path not found.", host.SessionLogOf(job));
            Assert.False(Directory.Exists(host.Dest));

            var noDestination = host.AddJob(UniqueName("NoDest"), host.MakeFolder("Docs", "a.txt"));
            // An empty destination must be rejected before staging. The FAILED_PREFLIGHT step in
            // the log and the empty staging root check this.
            noDestination.LocalFolderPath = "";
            host.Jobs.AddOrUpdateJob(noDestination);
            completion = await host.RunAsync(noDestination);
            Assert.Equal("Local destination folder path is not configured.", completion.ErrorMessage);
            Assert.Contains("STEP: FAILED_PREFLIGHT", host.SessionLogOf(noDestination));
            Assert.Empty(Directory.GetDirectories(host.StagingRoot, noDestination.JobId + "_*"));

            var usbNotConnected = host.AddJob(UniqueName("Usb"), host.MakeFolder("Docs", "a.txt"));
            // A removable destination whose path does not exist must fail with the message that
            // the destination is not available.
            usbNotConnected.IsRemovableDestination = true;
            usbNotConnected.LocalFolderPath = Path.Combine(host.WorkFolder, "usb", "Backups");
            host.Jobs.AddOrUpdateJob(usbNotConnected);
            completion = await host.RunAsync(usbNotConnected);
            Assert.StartsWith("The backup destination is not available. Check that the drive", completion.ErrorMessage);
        }

        [Fact]
        public async Task RetentionRemovesOnlyThisJobsExpiredRuns()
        {
            using var host = new ServiceEngineHost();
            var job = host.AddJob(UniqueName("Keep"), host.MakeFolder("Docs", "a.txt"));
            // Builds a destination entry whose name is a timestamp daysAgo days back, then _ and a
            // name, matching the way run outputs are named.
            string Entry(int daysAgo, string name) => Path.Combine(host.Dest, $"{DateTime.Now.AddDays(-daysAgo):yyyy-MM-dd_HH-mm-ss}_{name}");
            var old = Directory.CreateDirectory(Entry(10, job.Name)).FullName;
            var oldZip = Entry(9, job.Name) + ".zip";
            File.WriteAllText(oldZip, "zip");
            var recent = Directory.CreateDirectory(Entry(2, job.Name)).FullName;
            var otherJob = Directory.CreateDirectory(Entry(10, "Other")).FullName;

            // Retention keeps 7 days. This job's entries from 10 and 9 days ago must go, its
            // 2-day-old entry stays, and the other job's 10-day-old entry stays despite its age.
            Assert.True((await host.RunAsync(job)).IsSuccess);

            Assert.False(Directory.Exists(old));
            Assert.False(File.Exists(oldZip));
            Assert.True(Directory.Exists(recent));
            Assert.True(Directory.Exists(otherJob));
            // Three folders remain: recent, otherJob and the new run folder.
            Assert.Equal(3, Directory.GetDirectories(host.Dest).Length);
            // Of the entries scanned, the two expired ones of this job are deleted and two are
            // skipped.
            Assert.Contains("scanned 4, deleted 2, failed 0, skipped 2", host.SessionLogOf(job));
        }

        [Fact]
        public async Task SourcesWithTheSameNameGetDistinctStagingNames()
        {
            using var host = new ServiceEngineHost();
            // Two folders named Docs and two files named notes.txt, each pair from different
            // parent folders.
            var job = host.AddJob(UniqueName("Clash"),
                host.MakeFolder("a/Docs", "1.txt"), host.MakeFolder("b/Docs", "2.txt"),
                Path.Combine(host.MakeFolder("a", "notes.txt"), "notes.txt"), Path.Combine(host.MakeFolder("b", "notes.txt"), "notes.txt"));

            Assert.True((await host.RunAsync(job)).IsSuccess);

            var runFolder = Directory.GetDirectories(host.Dest).Single();
            Assert.True(File.Exists(Path.Combine(runFolder, "Docs", "1.txt")));
            // The second source with a clashing name gets _b, placed before the extension for a
            // file: Docs_b and notes_b.txt. The first source keeps its plain name.
            Assert.True(File.Exists(Path.Combine(runFolder, "Docs_b", "2.txt")));
            Assert.Equal("content of a/notes.txt", File.ReadAllText(Path.Combine(runFolder, "notes.txt")));
            Assert.Equal("content of b/notes.txt", File.ReadAllText(Path.Combine(runFolder, "notes_b.txt")));
        }
    }
}
