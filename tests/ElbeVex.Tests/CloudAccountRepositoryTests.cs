/*
 * Exercises CloudAccountRepository against one JSON file in a temporary folder created for each
 * test. Several repository instances are opened on that one path to show that each instance reads
 * what another wrote. The tests cover placeholder accounts that are created for a sign-in and
 * later finalized or deleted, lookups by id and provider, deletion, and many writers working in
 * parallel. Dispose removes the folder after each test.
 */
using ElbeVex.Core;
using Xunit;

namespace ElbeVex.Tests
{
    public class CloudAccountRepositoryTests : IDisposable
    {
        /// <summary>
        /// A fresh GUID per test instance keeps tests that run in parallel from sharing a file.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "elbevex-accounts-" + Guid.NewGuid().ToString("N"));
        private string FilePath => Path.Combine(_dir, "cloud_accounts.json");

        public void Dispose()
        {
            if (Directory.Exists(_dir))
                Directory.Delete(_dir, true);
        }

        [Fact]
        public void OneDriveLinkAndServiceGoogleAccountAreSeenByAnotherInstance()
        {
            // The Service stores a Google account; the App links a OneDrive account through a placeholder.
            new CloudAccountRepository(FilePath).AddOrUpdateAccount(new CloudAccount
            {
                AccountId = "g1", ProviderType = ProviderType.GoogleDrive, Email = "g@x.test", IsActive = true
            });
            var app = new CloudAccountRepository(FilePath);
            var placeholder = app.CreateNewAccount(ProviderType.OneDrive);
            // A placeholder from CreateNewAccount must not count as active until it is finalized
            // and flagged active.
            Assert.Empty(app.GetActiveAccountsByProvider(ProviderType.OneDrive));
            placeholder.FinalizeLink("o@x.test");
            placeholder.IsActive = true;
            app.AddOrUpdateAccount(placeholder);

            // A new instance on the same path must see both writes. Neither writer may overwrite
            // the other's account with a stale copy of the file.
            var other = new CloudAccountRepository(FilePath);
            var oneDrive = Assert.Single(other.GetAccountsByProvider(ProviderType.OneDrive));
            Assert.Equal("o@x.test", oneDrive.Email);
            Assert.False(string.IsNullOrWhiteSpace(oneDrive.TokenFolderName));
            Assert.Equal("g@x.test", other.GetAccountById("g1")!.Email);
            Assert.Single(other.GetActiveAccountsByProvider(ProviderType.GoogleDrive));
            Assert.Null(other.GetAccountById("missing"));

            other.DeleteAccount("g1");
            Assert.Empty(new CloudAccountRepository(FilePath).GetAccountsByProvider(ProviderType.GoogleDrive));
        }

        [Fact]
        public void FailedSignInRemovesOnlyThePlaceholder()
        {
            var repo = new CloudAccountRepository(FilePath);
            var kept = repo.CreateNewAccount(ProviderType.OneDrive);
            var failed = repo.CreateNewAccount(ProviderType.OneDrive);

            // Deletes by token folder name, as after a failed sign-in. The other placeholder has a
            // different folder name, so it must survive.
            repo.DeleteAccountByTokenFolderName(failed.TokenFolderName!);

            Assert.Equal(kept.AccountId, Assert.Single(repo.GetAccountsByProvider(ProviderType.OneDrive)).AccountId);
        }

        [Fact]
        public void ConcurrentWritersLoseNoAccount()
        {
            // Eight tasks each add 10 accounts, every add through its own repository instance, for
            // 80 accounts in all. A read-modify-write race that drops any account leaves the final
            // count below 80.
            var writers = Enumerable.Range(0, 8).Select(t => Task.Run(() =>
            {
                for (int i = 0; i < 10; i++)
                    new CloudAccountRepository(FilePath).AddOrUpdateAccount(
                        new CloudAccount { AccountId = $"a{t}-{i}", ProviderType = ProviderType.OneDrive, IsActive = true });
            }));
            Task.WaitAll(writers.ToArray());

            Assert.Equal(80, new CloudAccountRepository(FilePath).GetActiveAccountsByProvider(ProviderType.OneDrive).Count);
        }
    }
}
