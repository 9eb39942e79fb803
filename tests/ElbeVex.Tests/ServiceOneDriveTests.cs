/*
 * Runs the Service's OneDriveService against MicrosoftStandInServer, a local server that each test
 * instance starts, with the login and Graph base URLs redirected through environment variables.
 * Each test first signs an account in through that server, which leaves the account entry and
 * token cache under the ProgramData data folder. It then builds OneDriveService from the account
 * as reloaded from disk. The tests cover silent refresh with cache write-back, folder create,
 * list, ensure and delete, sliced and single uploads followed by retention, and readiness after a
 * revoked sign-in.
 */
using ElbeVex.Core;
using ElbeVex.Service;
using ElbeVex.Stubs.MicrosoftStandIn;
using Microsoft.Extensions.Logging.Abstractions;
using Microsoft.Identity.Client;
using Xunit;

namespace ElbeVex.Tests
{
    // The Service's OneDrive classes on the real MSAL and Microsoft.Graph packages, pointed at stubs/MicrosoftStandIn.
    [Collection("ServiceHost")]
    public class ServiceOneDriveTests : IDisposable
    {
        /// <summary>
        /// ProgramData\ElbeVex is the folder the Service reads accounts and token caches from; the
        /// tests write into it directly, so Dispose has to remove what they add.
        /// </summary>
        private static readonly string DataFolder =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex");

        /// <summary>
        /// Per-instance folder given to the server for its own state; the upload test also puts its
        /// local files under it, so one recursive delete clears both.
        /// </summary>
        private readonly string _standInDir = Path.Combine(Path.GetTempPath(), "elbevex-ms-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// A unique email per test instance keeps one test's sign-in and revocation from touching
        /// another's account.
        /// </summary>
        private readonly string _email = $"user-{Guid.NewGuid():N}@example.com";
        private readonly MicrosoftStandInServer _microsoft;
        /// <summary>
        /// Set only once SignedInServiceAsync has run; Dispose uses it to find the account entry
        /// and token folder to delete, so a test that never signs in leaves neither behind.
        /// </summary>
        private CloudAccount? _account;

        public ServiceOneDriveTests()
        {
            // Access tokens live 60 s, under MSAL's five-minute margin: every silent call refreshes through the stand-in.
            _microsoft = MicrosoftStandInServer.Start(0, _standInDir, accessTokenSeconds: 60);
            // Both variables are process-wide and must be set before any OneDriveService is built,
            // so that the Service code talks to this server.
            Environment.SetEnvironmentVariable("ELBEVEX_MS_LOGIN_URL", _microsoft.BaseUrl);
            Environment.SetEnvironmentVariable("ELBEVEX_GRAPH_URL", _microsoft.GraphUrl);
        }

        public void Dispose()
        {
            _microsoft.Dispose();
            // The token folder is deleted recursively along with the account entry because each
            // refresh rewrites the cache file inside it.
            if (_account != null)
            {
                new CloudAccountRepository(Path.Combine(DataFolder, "cloud_accounts.json")).DeleteAccount(_account.AccountId);
                Directory.Delete(Path.Combine(DataFolder, "OneDriveTokens", _account.TokenFolderName!), true);
            }
            Directory.Delete(_standInDir, true);
        }

        // The state the App's OneDrive link leaves (cloud_accounts.json entry + MSAL cache), then the Service's own view of it.
        private async Task<OneDriveService> SignedInServiceAsync()
        {
            _account = await _microsoft.SignInAsync(DataFolder, _email);
            // Reloads the account from cloud_accounts.json rather than using the returned object,
            // so the service starts from exactly what is on disk.
            var saved = new CloudAccountRepository(Path.Combine(DataFolder, "cloud_accounts.json")).GetAccountById(_account.AccountId)!;
            return new OneDriveService(NullLogger<OneDriveService>.Instance, saved,
                new OneDriveTokenStorageProvisioner(NullLogger<OneDriveTokenStorageProvisioner>.Instance));
        }

        [Fact]
        public async Task SignedInAccountIsReadyAgainAndAgainFromTheAppCache()
        {
            var drive = await SignedInServiceAsync();
            // The MSAL cache written by the sign-in; comparing it before and after the first
            // readiness check shows whether the rotated refresh token was saved.
            var cacheFile = Path.Combine(DataFolder, "OneDriveTokens", _account!.TokenFolderName!, "msal.cache");
            var before = File.ReadAllText(cacheFile);

            Assert.True(await drive.IsReadyAsync());
            // Each refresh replaces the refresh token: the next one only works if the Service wrote the cache back.
            Assert.NotEqual(before, File.ReadAllText(cacheFile));
            // A second check must also succeed; with 60-second tokens it refreshes again, and that
            // refresh can only use the token the first check wrote back.
            Assert.True(await drive.IsReadyAsync());
            Assert.Null(drive.LastReadinessException);
        }

        [Fact]
        public async Task FoldersAreCreatedListedAndEnsured()
        {
            var drive = await SignedInServiceAsync();
            // A fresh account's root has no folders. The root is named here by the id from
            // GetRootFolderAsync and further down by the literal "root".
            Assert.Empty(await drive.ListFoldersAsync((await drive.GetRootFolderAsync()).Id));

            var backups = await drive.CreateFolderAsync("Backups");
            var daily = await drive.CreateFolderAsync("Daily", backups);
            // Creating a name that already exists at the root returns the existing id instead of a
            // second folder, and a null parent means the root.
            Assert.Equal(backups, await drive.CreateFolderAsync("Backups", null));

            var top = Assert.Single(await drive.ListFoldersAsync("root"));
            // RelativePath is built from the root down and joined with backslashes, so a top-level
            // folder's path is just its name.
            Assert.Equal((backups, "Backups", "Backups"), (top.Id, top.Name, top.RelativePath));
            var child = Assert.Single(await drive.ListFoldersAsync(backups));
            Assert.Equal((daily, @"Backups\Daily"), (child.Id, child.RelativePath));

            // EnsureFolderPathAsync walks the existing Backups\Daily chain, creates Monday under
            // it and returns its id; GetFolderPathAsync maps that id back to the same backslash
            // path.
            var monday = await drive.EnsureFolderPathAsync(@"Backups\Daily\Monday");
            Assert.Equal(@"Backups\Daily\Monday", await drive.GetFolderPathAsync(monday));
            // Forward slashes resolve to the same existing folder, so nothing new is created.
            Assert.Equal(monday, await drive.EnsureFolderPathAsync("Backups/Daily/Monday"));

            // Deleting the top folder removes its whole subtree, so even the deepest descendant no
            // longer exists.
            await drive.DeleteFolderAsync(backups);
            Assert.False(await drive.FolderExistsAsync(monday));
        }

        [Fact]
        public async Task UploadLandsAndRetentionRemovesOnlyOldRuns()
        {
            var drive = await SignedInServiceAsync();
            var folder = await drive.CreateFolderAsync("Retention");
            var local = Directory.CreateDirectory(Path.Combine(_standInDir, "local")).FullName;
            // Random bytes let the stored upload be compared byte for byte with its source.
            string Write(string name, int size)
            {
                var bytes = new byte[size];
                Random.Shared.NextBytes(bytes);
                File.WriteAllBytes(Path.Combine(local, name), bytes);
                return Path.Combine(local, name);
            }
            // Over 4 MiB goes through an upload session in slices; the others are single PUTs.
            var newRun = Write(DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") + "_Job.zip", 5 * 1024 * 1024 + 17);
            // Named ten days back, which is past the seven-day retention used below; at 1000 bytes
            // it goes up in a single PUT.
            var oldRun = Write(DateTime.Now.AddDays(-10).ToString("yyyy-MM-dd_HH-mm-ss") + "_Job.zip", 1000);
            // A name without a run timestamp, which retention has to leave alone.
            var other = Write("notes.txt", 10);

            var reports = new List<CloudUploadProgress>();
            foreach (var file in new[] { newRun, oldRun, other })
                await drive.UploadFileAsync(file, folder, new SynchronousProgress(reports.Add));
            // At least one report for the large file lies strictly between 0 and its size, which
            // shows it went up in several slices.
            Assert.Contains(reports, r => r.FilePath == newRun && r.BytesTransferred > 0 && r.BytesTransferred < r.TotalBytes);
            // For every file, the last report is marked completed and carries the full local
            // length.
            Assert.All(reports.GroupBy(r => r.FilePath), g => Assert.True(g.Last().IsCompleted && g.Last().BytesTransferred == new FileInfo(g.Key).Length));
            // The server keeps uploaded bodies in graph\content; one of them must equal the large
            // file exactly, so its slices were joined in order.
            Assert.Contains(Directory.GetFiles(Path.Combine(_standInDir, "graph", "content")),
                stored => File.ReadAllBytes(stored).AsSpan().SequenceEqual(File.ReadAllBytes(newRun)));

            // Worked case: three items are scanned, and the ten-day-old run is older than 7 days
            // and is deleted. Today's run and notes.txt are skipped, and none fail.
            var result = await drive.EnforceRetentionAsync(folder, 7);
            Assert.Equal((3, 1, 2, 0), (result.ScannedItems, result.DeletedItems, result.SkippedItems, result.FailedItems));
            // A second pass finds only the two items the first pass kept.
            Assert.Equal((2, 0), ((await drive.EnforceRetentionAsync(folder, 7)).ScannedItems, result.FailedItems));
        }

        [Fact]
        public async Task RevokedSignInFailsReadinessAsAuthenticationFailure()
        {
            var drive = await SignedInServiceAsync();
            // Revoke invalidates this email's sign-in on the server, and with 60-second tokens the
            // readiness check must refresh and so meets the refusal.
            _microsoft.Revoke(_email);

            Assert.False(await drive.IsReadyAsync());
            // The MSAL exception is kept on the service rather than swallowed, so callers can
            // classify it.
            Assert.IsType<MsalUiRequiredException>(drive.LastReadinessException);
            // The classifier must map the interactive-sign-in-required error for OneDrive to
            // AuthenticationRequired.
            var failure = BackupFailureClassifier.Classify(drive.LastReadinessException!, ProviderType.OneDrive, null);
            Assert.Equal(BackupFailureCategory.AuthenticationRequired, failure.Category);
        }

        /// <summary>
        /// Minimal IProgress that calls the given delegate directly, with no context switch.
        /// </summary>
        private sealed class SynchronousProgress(Action<CloudUploadProgress> report) : IProgress<CloudUploadProgress>
        {
            public void Report(CloudUploadProgress value) => report(value);
        }
    }
}
