/*
 * Drives the Service's Google Drive classes against a GoogleStandInServer that each test starts on
 * a local port and wires in through the ELBEVEX_GOOGLE_* environment variables. SignInAsync
 * performs the App's part of the authorization code flow, which saves an account and its token in
 * the shared data folder. Each test then uses a GoogleDriveService for that account to create,
 * list and delete folders, upload, enforce retention, or check readiness after a revoked token.
 * Dispose stops the server and deletes the account, its token folder and the server's folder.
 */
using ElbeVex.Core;
using ElbeVex.Service;
using ElbeVex.Stubs.GoogleStandIn;
using Google.Apis.Auth.OAuth2.Responses;
using Microsoft.Extensions.Logging.Abstractions;
using Newtonsoft.Json;
using System.Text.Json.Nodes;
using Xunit;

namespace ElbeVex.Tests
{
    // The Service's Google classes on the real Google.Apis packages, pointed at stubs/GoogleStandIn.
    [Collection("ServiceHost")]
    public class ServiceGoogleTests : IDisposable
    {
        private static readonly string DataFolder =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex");

        private readonly string _standInDir = Path.Combine(Path.GetTempPath(), "elbevex-google-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// A unique address per test, given to the server as the signed-in user and checked on the
        /// saved account.
        /// </summary>
        private readonly string _email = $"user-{Guid.NewGuid():N}@example.com";
        /// <summary>
        /// Not readonly, because the retention test restarts the server and replaces this
        /// reference.
        /// </summary>
        private GoogleStandInServer _google;
        /// <summary>
        /// Uses the shared accounts file, so Dispose must delete the account this test added.
        /// </summary>
        private readonly CloudAccountRepository _accounts = new(Path.Combine(DataFolder, "cloud_accounts.json"));
        private readonly GoogleDriveSessionFactory _sessions =
            new(NullLogger<GoogleDriveSessionFactory>.Instance, new GoogleTokenStorageProvisioner(NullLogger<GoogleTokenStorageProvisioner>.Instance));
        /// <summary>
        /// Set by SignInAsync. It stays null when a test never signs in, and then Dispose removes
        /// no account.
        /// </summary>
        private CloudAccount? _account;

        public ServiceGoogleTests()
        {
            // Port 0 lets the server take a free port. Its URLs are exported before any sign-in
            // runs.
            _google = GoogleStandInServer.Start(0, _standInDir, _email);
            Environment.SetEnvironmentVariable("ELBEVEX_GOOGLE_AUTH_URL", _google.AuthUrl);
            Environment.SetEnvironmentVariable("ELBEVEX_GOOGLE_TOKEN_URL", _google.TokenUrl);
            Environment.SetEnvironmentVariable("ELBEVEX_GOOGLE_REVOKE_URL", _google.RevokeUrl);
            Environment.SetEnvironmentVariable("ELBEVEX_GOOGLE_DRIVE_URL", _google.DriveUrl);
        }

        public void Dispose()
        {
            _google.Dispose();
            if (_account != null)
            {
                _accounts.DeleteAccount(_account.AccountId);
                var tokens = Path.Combine(DataFolder, "GoogleTokens", _account.TokenFolderName!);
                if (Directory.Exists(tokens))
                    Directory.Delete(tokens, true);
            }
            Directory.Delete(_standInDir, true);
        }

        // What the App does for GET_AUTH_URL / SUBMIT_AUTH_CODE: open the URL, take the code from the redirect.
        private async Task<CloudAccount> SignInAsync()
        {
            var bootstrap = new GoogleDriveAuthBootstrapService(NullLogger<GoogleDriveAuthBootstrapService>.Instance, _accounts);
            var authUrl = await bootstrap.GetManualAuthUrlAsync();
            // The URL must target the configured auth endpoint and request the drive.file scope.
            Assert.StartsWith(_google.AuthUrl + "?", authUrl);
            Assert.Contains(Uri.EscapeDataString("https://www.googleapis.com/auth/drive.file"), authUrl);

            // Redirects are not followed, so the Location header that carries the code can be read
            // directly.
            using var browser = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false });
            var redirect = (await browser.GetAsync(authUrl)).Headers.Location!;
            Assert.StartsWith("http://localhost:8080/?code=", redirect.ToString());
            // Takes the text between code= and the next &, then unescapes it. For example, a query
            // ?code=ab%2Fc&scope=x yields ab/c.
            var code = Uri.UnescapeDataString(redirect.Query.Split("code=")[1].Split('&')[0]);

            // Assigns the account for Dispose before any later assertion can fail.
            return _account = await bootstrap.ExchangeCodeAndCreateOrUpdateAccountAsync(code);
        }

        private async Task<GoogleDriveService> SignedInServiceAsync() =>
            new(NullLogger<GoogleDriveService>.Instance, await SignInAsync(), _sessions);

        [Fact]
        public async Task SubmittedCodeSavesActiveAccountAndItsToken()
        {
            var account = await SignInAsync();

            // A fresh repository on the same file shows the account was persisted, not just
            // returned.
            var saved = new CloudAccountRepository(Path.Combine(DataFolder, "cloud_accounts.json")).GetAccountById(account.AccountId)!;
            Assert.Equal(_email, saved.Email);
            Assert.True(saved.IsActive);
            Assert.Equal(ProviderType.GoogleDrive, saved.ProviderType);
            // The token file is named after the TokenResponse type's full name, a dash and the
            // account's CredentialKey, inside the account's token folder.
            var tokenFile = Path.Combine(DataFolder, "GoogleTokens", saved.TokenFolderName!, "Google.Apis.Auth.OAuth2.Responses.TokenResponse-" + saved.CredentialKey);
            Assert.False(string.IsNullOrEmpty(JsonConvert.DeserializeObject<TokenResponse>(File.ReadAllText(tokenFile))!.RefreshToken));
            // No _bootstrap token folder may remain once the code has been exchanged.
            Assert.False(Directory.Exists(Path.Combine(DataFolder, "GoogleTokens", "_bootstrap")));
            Assert.True(await new GoogleDriveService(NullLogger<GoogleDriveService>.Instance, saved, _sessions).IsReadyAsync());
        }

        [Fact]
        public async Task FoldersAreCreatedAndListedBelowTheManagedRoot()
        {
            var drive = await SignedInServiceAsync();
            // Passing null! asks for folders at the top of the managed root, and a new account has
            // none.
            Assert.Empty(await drive.ListFoldersAsync(null!));

            var backups = await drive.CreateFolderAsync("Backups");
            var daily = await drive.CreateFolderAsync("Daily", backups);

            var top = Assert.Single(await drive.ListFoldersAsync(null!));
            Assert.Equal((backups, "Backups", "Backups"), (top.Id, top.Name, top.RelativePath));
            var child = Assert.Single(await drive.ListFoldersAsync(backups));
            // Relative paths join folder names with backslashes.
            Assert.Equal((daily, @"Backups\Daily"), (child.Id, child.RelativePath));
            Assert.Equal(@"Backups\Daily", await drive.GetFolderPathAsync(daily));
        }

        [Fact]
        public async Task EnsureFolderPathCreatesThenReusesThePath()
        {
            var drive = await SignedInServiceAsync();

            var created = await drive.EnsureFolderPathAsync(@"Office\Weekly");
            Assert.True(await drive.FolderExistsAsync(created));
            // Forward slashes resolve to the same folder id, and no second top-level folder is
            // created.
            Assert.Equal(created, await drive.EnsureFolderPathAsync("Office/Weekly"));
            Assert.Single(await drive.ListFoldersAsync(null!));
            Assert.Equal(@"Office\Weekly", await drive.GetFolderPathAsync(created));

            // Deleting the root folder also removes everything below it.
            await drive.DeleteFolderAsync((await drive.GetRootFolderAsync()).Id);
            Assert.False(await drive.FolderExistsAsync(created));
        }

        [Fact]
        public async Task UploadLandsAndRetentionRemovesOnlyOldRuns()
        {
            var drive = await SignedInServiceAsync();
            var folder = await drive.CreateFolderAsync("Retention");
            var other = await drive.CreateFolderAsync("Other", folder);
            // The name follows the run naming, but its age on the server comes from the
            // CreatedTime set below.
            var oldRun = Path.Combine(_standInDir, "2020-01-01_00-00-00_Job.zip");
            File.WriteAllBytes(oldRun, new byte[10]);
            await drive.UploadFileAsync(oldRun, folder);

            // Age all the stand-in's store holds, then restart it on the same port to load that.
            var store = Path.Combine(_standInDir, "drive");
            // Every stored item, folders included, gets a CreatedTime 10 days back. The server is
            // restarted on the same port so it loads the change while the service's URLs stay
            // valid.
            foreach (var file in Directory.GetFiles(store, "*.json"))
            {
                var item = JsonNode.Parse(File.ReadAllText(file))!;
                item["CreatedTime"] = DateTime.UtcNow.AddDays(-10);
                File.WriteAllText(file, item.ToJsonString());
            }
            _google.Dispose();
            _google = GoogleStandInServer.Start(new Uri(_google.BaseUrl).Port, _standInDir, _email);

            var localRun = Path.Combine(_standInDir, DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") + "_Job.zip");
            // 300,000 random bytes, which are compared byte for byte against the stored copy
            // afterwards.
            var content = new byte[300_000];
            Random.Shared.NextBytes(content);
            File.WriteAllBytes(localRun, content);
            CloudUploadProgress? last = null;
            // SynchronousProgress reports on the uploading thread, so last holds the final report
            // as soon as the upload returns. Progress<T> would post its reports elsewhere.
            await drive.UploadFileAsync(localRun, folder, new SynchronousProgress(p => last = p));
            Assert.True(last!.IsCompleted);
            Assert.Equal(content.Length, last.BytesTransferred);

            // With 7 days kept, three items are scanned. The aged upload is deleted, while the
            // aged Other folder and the new upload are skipped.
            var result = await drive.EnforceRetentionAsync(folder, 7);

            Assert.Equal((3, 1, 2, 0), (result.ScannedItems, result.DeletedItems, result.SkippedItems, result.FailedItems));
            Assert.True(await drive.FolderExistsAsync(other));
            Assert.Equal(content, File.ReadAllBytes(Assert.Single(Directory.GetFiles(store, "*.bin"))));
        }

        [Fact]
        public async Task RevokedTokenFailsReadinessAsAuthenticationFailure()
        {
            var drive = await SignedInServiceAsync();
            // Reads the saved refresh token through the same flow the sessions use, then revokes
            // it at the server.
            var token = await _sessions.CreateFlow(_account!).DataStore.GetAsync<TokenResponse>(_account!.CredentialKey);
            using (var http = new HttpClient())
                (await http.PostAsync(_google.RevokeUrl + "?token=" + Uri.EscapeDataString(token.RefreshToken), null)).EnsureSuccessStatusCode();

            Assert.False(await drive.IsReadyAsync());
            // LastReadinessException holds the failure behind the false result. Classified for
            // GoogleDrive with no destination, it must come out as AuthenticationRequired.
            var failure = BackupFailureClassifier.Classify(drive.LastReadinessException, ProviderType.GoogleDrive, null);
            Assert.Equal(BackupFailureCategory.AuthenticationRequired, failure.Category);
        }

        private sealed class SynchronousProgress(Action<CloudUploadProgress> report) : IProgress<CloudUploadProgress>
        {
            public void Report(CloudUploadProgress value) => report(value);
        }
    }
}
