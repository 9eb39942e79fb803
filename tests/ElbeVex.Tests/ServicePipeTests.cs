/*
 * Drives the real Service end to end through its named pipes. ServicePipeHost is an xUnit class
 * fixture: it starts the built Service assembly with dotnet and waits until the command pipe
 * answers. It then sends each request as one JSON line and reads one JSON line back.
 * EventPipeListener connects to the separate event pipe and keeps every event, so a test can pick
 * out one job's PROGRESS and COMPLETED lines. The tests save, list, delete, run and cancel
 * local-folder jobs and restore an AES zip, checking both pipe replies and jobs.json on disk. The
 * Service process, the ProgramData folder and the fixture's WorkFolder are shared by all tests and
 * torn down once in Dispose.
 */
using System.Diagnostics;
using System.IO.Pipes;
using System.Text;
using ElbeVex.Core;
using ElbeVex.Service;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;
using Xunit;

namespace ElbeVex.Tests
{
    /// <summary>The real Service process (Program.Main) with the App's side of its pipes, as BackupPipeClient speaks it.</summary>
    public sealed class ServicePipeHost : IDisposable
    {
        /// <summary>
        /// The same ProgramData folder the running Service uses; jobs.json, license.key and
        /// trial.details here are read by that process.
        /// </summary>
        public static readonly string DataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex");
        /// <summary>
        /// Used for both requests and replies: dates are written as second-precision strings
        /// without a zone, and null members are left out.
        /// </summary>
        public static readonly JsonSerializerSettings Settings = new() { DateFormatString = "yyyy-MM-ddTHH:mm:ss", NullValueHandling = NullValueHandling.Ignore };
        /// <summary>
        /// Every source and destination the tests create lies under this folder, which is how
        /// Dispose finds the jobs to remove.
        /// </summary>
        public readonly string WorkFolder = Path.Combine(Path.GetTempPath(), "elbevex-pipe-" + Guid.NewGuid().ToString("N"));
        private readonly Process _service;
        /// <summary>
        /// A field initializer, so it exists before the constructor deletes license.key; it is
        /// disposed only after the Service has been killed.
        /// </summary>
        private readonly LicenseFilesKept _licenseFiles = new();

        public ServicePipeHost()
        {
            Directory.CreateDirectory(DataFolder);
            Directory.CreateDirectory(WorkFolder);
            // With license.key removed, the Service's licence state comes from the trial file
            // written next.
            File.Delete(Path.Combine(DataFolder, "license.key"));
            // As the App's LicenseService.StartTrial writes it.
            File.WriteAllText(Path.Combine(DataFolder, "trial.details"), DateTime.Now.ToString("yyyy-MM-dd"));

            // Starts the assembly that holds BackupPipeServer under dotnet; the path is quoted so
            // a folder with spaces stays one argument.
            var start = new ProcessStartInfo("dotnet", "\"" + typeof(BackupPipeServer).Assembly.Location + "\"") { RedirectStandardOutput = true, RedirectStandardError = true };
            // Failure reports go by mail: point them at this machine, where nothing listens on port 9.
            start.Environment["ELBEVEX_SMTP_HOST"] = "127.0.0.1";
            start.Environment["ELBEVEX_SMTP_PORT"] = "9";
            _service = Process.Start(start)!;
            // Both redirected streams are drained into empty handlers so that a full output buffer
            // never stalls the Service.
            _service.OutputDataReceived += (_, _) => { };
            _service.ErrorDataReceived += (_, _) => { };
            _service.BeginOutputReadLine();
            _service.BeginErrorReadLine();

            // SendAsync turns a connect timeout or IO error into a reply carrying only the
            // message, so the loop retries every 200 ms until GET_JOBS succeeds. The assert ends
            // the wait after 30 s or as soon as the process has exited.
            for (var waited = Stopwatch.StartNew(); !SendAsync("GET_JOBS").Result.Success; Thread.Sleep(200))
                Assert.True(waited.Elapsed < TimeSpan.FromSeconds(30) && !_service.HasExited, "The Service did not answer on its command pipe.");
        }

        /// <summary>
        /// One request per connection: connect within 5 s, write the serialized PipeCommand and a
        /// newline, flush, then read exactly one reply line.
        /// </summary>
        public static async Task<IpcResponse> SendAsync(string command, string? payload = null)
        {
            try
            {
                using var pipe = new NamedPipeClientStream(".", "EliteBackupPipe", PipeDirection.InOut, PipeOptions.Asynchronous);
                await pipe.ConnectAsync(5000);
                var buffer = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new PipeCommand { Command = command, Payload = payload }, Settings) + Environment.NewLine);
                await pipe.WriteAsync(buffer);
                await pipe.FlushAsync();
                // leaveOpen is true, so disposing the reader leaves the pipe to its own using.
                using var reader = new StreamReader(pipe, Encoding.UTF8, false, 1024, true);
                // A missing or empty reply line deserializes to null and falls back to a blank
                // IpcResponse.
                return JsonConvert.DeserializeObject<IpcResponse>(await reader.ReadLineAsync() ?? "", Settings) ?? new IpcResponse();
            }
            catch (Exception ex) when (ex is TimeoutException || ex is IOException)
            {
                // Only timeouts and IO errors become a failed reply; any other exception, such as
                // malformed JSON, reaches the test.
                return new IpcResponse { Message = ex.Message };
            }
        }

        public void Dispose()
        {
            // Kill(true) ends the whole process tree, and waiting for exit keeps the Service from
            // writing jobs.json while the cleanup edits it.
            _service.Kill(true);
            _service.WaitForExit();
            _licenseFiles.Dispose();
            // Removes only jobs whose destination lies under this fixture's WorkFolder and leaves
            // the rest of the shared file intact. Jobs without a LocalFolderPath are not matched,
            // so the restore test deletes its own job.
            new JobRepository(Path.Combine(DataFolder, "jobs.json")).MutateJobs(jobs => jobs.RemoveAll(j => j.LocalFolderPath?.StartsWith(WorkFolder) == true));
            Directory.Delete(WorkFolder, true);
        }
    }

    /// <summary>Reads the event pipe as the App's event listener does, keeping every line.</summary>
    internal sealed class EventPipeListener : IDisposable
    {
        /// <summary>
        /// Read-only client of the event pipe, which is separate from the command pipe.
        /// </summary>
        private readonly NamedPipeClientStream _pipe = new(".", "EliteBackupEventPipe", PipeDirection.In, PipeOptions.Asynchronous);
        /// <summary>
        /// Written by the background reader and read by test threads, so every access takes the
        /// lock on this list.
        /// </summary>
        private readonly List<IpcResponse> _events = new();

        public EventPipeListener()
        {
            // Connecting in the constructor means the listener is attached before the test sends
            // RUN_JOB.
            _pipe.Connect(5000);
            // The reader runs until ReadLineAsync reports end of stream.
            _ = Task.Run(async () =>
            {
                using var reader = new StreamReader(_pipe, Encoding.UTF8);
                for (string? line; (line = await reader.ReadLineAsync()) != null;)
                    lock (_events) _events.Add(JsonConvert.DeserializeObject<IpcResponse>(line, ServicePipeHost.Settings)!);
            });
        }

        /// <summary>
        /// Every payload is read through JobProgressEvent only for its JobId, completion payloads
        /// included. The event's Message is returned as its kind, and the list is copied while the
        /// lock is held.
        /// </summary>
        public List<(string Kind, string Payload)> Of(Guid jobId)
        {
            lock (_events)
                return _events.Where(e => e.HasPayload && JsonConvert.DeserializeObject<JobProgressEvent>(e.Payload!)!.JobId == jobId)
                    .Select(e => (e.Message!, e.Payload!)).ToList();
        }

        public async Task<JobCompletedEvent> CompletionOfAsync(Guid jobId)
        {
            // Polls every 100 ms for up to 60 s, and the first COMPLETED event for the job is
            // deserialized in full.
            for (var waited = Stopwatch.StartNew(); waited.Elapsed < TimeSpan.FromSeconds(60); await Task.Delay(100))
            {
                var completed = Of(jobId).FirstOrDefault(e => e.Kind == "COMPLETED");
                // FirstOrDefault on the tuple list yields a default with a null Payload, which
                // means no completion has arrived yet.
                if (completed.Payload != null)
                    return JsonConvert.DeserializeObject<JobCompletedEvent>(completed.Payload, ServicePipeHost.Settings)!;
            }
            throw new TimeoutException("No COMPLETED event for job " + jobId);
        }

        public void Dispose() => _pipe.Dispose();
    }

    [Collection("ServiceHost")]
    public class ServicePipeTests : IClassFixture<ServicePipeHost>
    {
        private readonly ServicePipeHost _host;

        public ServicePipeTests(ServicePipeHost host) => _host = host;

        private static Task<IpcResponse> SendAsync(string command, string? payload = null) => ServicePipeHost.SendAsync(command, payload);

        /// <summary>
        /// Builds an enabled zip job that backs up one source into WorkFolder\dest with 7-day
        /// retention, then saves it through SAVE_JOB and asserts success.
        /// </summary>
        private async Task<BackupJob> SaveLocalJobAsync(string source)
        {
            var job = new BackupJob
            {
                JobId = Guid.NewGuid(), Name = "Pipe-" + Guid.NewGuid().ToString("N")[..8], Status = "Idle", IsEnabled = true,
                ProviderType = ProviderType.LocalNetwork, LocalFolderPath = Path.Combine(_host.WorkFolder, "dest"),
                SourcePaths = new List<string> { source }, CompressionMode = BackupCompressionMode.Zip, RetentionDays = 7
            };
            // The App sends SAVE_JOB with default serializer settings.
            Assert.True((await SendAsync("SAVE_JOB", JsonConvert.SerializeObject(job))).Success);
            return job;
        }

        /// <summary>
        /// RUN_JOB payload: the job id with an empty path override and encryption turned off.
        /// </summary>
        private static string RunPayload(BackupJob job) => JsonConvert.SerializeObject(new
        {
            job.JobId, SourcePathOverride = "", EnableBackupEncryption = false, ArchiveEncryptionMode = BackupEncryptionMode.None
        }, ServicePipeHost.Settings);

        private static async Task<List<BackupJob>> GetJobsAsync()
        {
            var reply = await SendAsync("GET_JOBS");
            Assert.True(reply.Success && reply.HasPayload, reply.Message);
            return JsonConvert.DeserializeObject<List<BackupJob>>(reply.Payload!)!;
        }

        /// <summary>
        /// Makes a folder holding one data.bin of the requested size; SetLength sets the length
        /// without the test writing any bytes, so even 4 GiB is quick.
        /// </summary>
        private string MakeSource(string name, long size)
        {
            var folder = Path.Combine(_host.WorkFolder, name);
            Directory.CreateDirectory(folder);
            using (var file = File.Create(Path.Combine(folder, "data.bin"))) file.SetLength(size);
            return folder;
        }

        [Fact]
        public async Task SavedJobsAreListedKeptInJobsJsonAndDeleted()
        {
            // The source here is the whole WorkFolder, and the job is only saved, never run.
            var job = await SaveLocalJobAsync(_host.WorkFolder);
            job.Name += "-edited";
            // Saving the same JobId again updates the existing entry, as the Single lookups that
            // follow require.
            Assert.True((await SendAsync("SAVE_JOB", JsonConvert.SerializeObject(job))).Success);

            Assert.Equal(job.Name, (await GetJobsAsync()).Single(j => j.JobId == job.JobId).Name);
            var jobsJson = Path.Combine(ServicePipeHost.DataFolder, "jobs.json");
            // Reading jobs.json directly shows the edit was written to disk, not only held in the
            // Service's memory.
            Assert.Equal(job.Name, new JobRepository(jobsJson).LoadJobs().Single(j => j.JobId == job.JobId).Name);

            Assert.True((await SendAsync("DELETE_JOB", job.JobId.ToString())).Success);
            Assert.DoesNotContain(await GetJobsAsync(), j => j.JobId == job.JobId);
            Assert.DoesNotContain(new JobRepository(jobsJson).LoadJobs(), j => j.JobId == job.JobId);
        }

        [Fact]
        public async Task RunJobRepliesAtOnceThenProgressAndOneCompletionArriveOnTheEventPipe()
        {
            using var events = new EventPipeListener();
            var job = await SaveLocalJobAsync(MakeSource("run", 4096));

            // RUN_JOB replies once the run is accepted; the outcome comes only as events.
            Assert.True((await SendAsync("RUN_JOB", RunPayload(job))).Success);
            var completion = await events.CompletionOfAsync(job.JobId);

            Assert.True(completion.IsSuccess, completion.ErrorMessage);
            Assert.Equal(job.Name, completion.JobName);
            // The short wait gives any event sent after COMPLETED time to arrive before the order
            // is checked.
            await Task.Delay(500);
            var kinds = events.Of(job.JobId).Select(e => e.Kind).ToList();
            Assert.Equal("COMPLETED", kinds[^1]);
            Assert.Single(kinds, "COMPLETED");
            Assert.Contains("PROGRESS", kinds);
            // Exactly one archive ending in an underscore, the job name and .zip is in the
            // destination.
            Assert.Single(Directory.GetFiles(job.LocalFolderPath!, "*_" + job.Name + ".zip"));
        }

        [Fact]
        public async Task CancelJobStopsARunningJobAndIsRefusedWhenNothingRuns()
        {
            using var events = new EventPipeListener();
            // 4L << 30 is 4 × 2^30 bytes, or 4 GiB, which keeps the run busy long enough to cancel
            // it partway.
            var job = await SaveLocalJobAsync(MakeSource("cancel", 4L << 30));
            // Before any run starts, CANCEL_JOB has nothing to stop and is refused.
            Assert.False((await SendAsync("CANCEL_JOB", job.JobId.ToString())).Success);

            Assert.True((await SendAsync("RUN_JOB", RunPayload(job))).Success);
            // A second RUN_JOB for a job that is already running is refused.
            Assert.False((await SendAsync("RUN_JOB", RunPayload(job))).Success);
            Assert.True((await SendAsync("CANCEL_JOB", job.JobId.ToString())).Success);

            var completion = await events.CompletionOfAsync(job.JobId);
            Assert.True(completion.IsCancelled);
            // The stored job keeps Cancelled as its status after the run stops.
            Assert.Equal("Cancelled", (await GetJobsAsync()).Single(j => j.JobId == job.JobId).Status);
        }

        [Fact]
        public async Task RestoreArchiveExtractsAnAesZipWithItsPasswordAndFailsWithAWrongOne()
        {
            var archive = Path.Combine(_host.WorkFolder, "backup.zip");
            // Setting a password on the stream and AESKeySize 256 on the entry makes SharpZipLib
            // write the entry AES-256 encrypted.
            using (var zip = new ZipOutputStream(File.Create(archive)) { Password = "S3cret-pass" })
            {
                zip.PutNextEntry(new ZipEntry("Docs/a.txt") { AESKeySize = 256 });
                zip.Write(Encoding.UTF8.GetBytes("restored content"));
            }
            // Restore payload: the archive path, a target folder under WorkFolder and a password,
            // which may be null.
            string Payload(string password, string target) => JsonConvert.SerializeObject(
                new { ArchivePath = archive, DestinationDirectory = Path.Combine(_host.WorkFolder, target), ArchivePassword = password }, ServicePipeHost.Settings);

            Assert.True((await SendAsync("RESTORE_ARCHIVE", Payload("S3cret-pass", "ok"))).Success);
            Assert.Equal("restored content", File.ReadAllText(Path.Combine(_host.WorkFolder, "ok", "Docs", "a.txt")));

            // A wrong password makes the restore fail, and the reply still carries a non-blank
            // message.
            var wrong = await SendAsync("RESTORE_ARCHIVE", Payload("wrong", "bad"));
            Assert.False(wrong.Success);
            Assert.False(string.IsNullOrWhiteSpace(wrong.Message));

            // No recovery file: the job that wrote the archive gives its stored password.
            var job = new BackupJob { JobId = Guid.NewGuid(), Name = "Pipe Restore", ArchivePasswordEncrypted = EncryptionHelper.EncryptToBase64("S3cret-pass") };
            Assert.True((await SendAsync("SAVE_JOB", JsonConvert.SerializeObject(job))).Success);
            // The copy is named with a run timestamp, an underscore and the job name, the same
            // pattern a backup run gives its archive, which ties it to the saved job.
            archive = Path.Combine(_host.WorkFolder, "2026-01-01_00-00-00_Pipe Restore.zip");
            File.Copy(Path.Combine(_host.WorkFolder, "backup.zip"), archive);
            // With a null password, success here depends on the Service finding the job by the
            // archive name and using its stored password.
            Assert.True((await SendAsync("RESTORE_ARCHIVE", Payload(null!, "same-system"))).Success);
            Assert.True(File.Exists(Path.Combine(_host.WorkFolder, "same-system", "Docs", "a.txt")));
            // This job has no LocalFolderPath, so the fixture's cleanup would not match it; it is
            // deleted here.
            await SendAsync("DELETE_JOB", job.JobId.ToString());
        }
    }
}
