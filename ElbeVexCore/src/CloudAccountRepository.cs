/*
 * Stores CloudAccount records as an indented JSON array in one file, by default under the common
 * application data folder. Reads open the file with shared read access and return a fresh list
 * each time. Every change goes through MutateAccounts, which opens the file exclusively, reads it,
 * applies the change and rewrites it through that one handle, so no other writer can interleave. A
 * process-wide lock serializes instances inside this process, and OpenWithRetry waits out brief
 * locks held by other processes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using Newtonsoft.Json;

namespace ElbeVex.Core
{
    /// <summary>
    /// Cloud accounts kept in cloud_accounts.json, which the App and the Service share. Every call
    /// reads the file afresh; changes are written under an exclusive file lock so that the other
    /// process and other instances never see a half-written file.
    /// </summary>
    public class CloudAccountRepository
    {
        /// <summary>
        /// This lock is static, so all repository instances in the process share it, even those
        /// pointing at different files.
        /// </summary>
        private static readonly object SyncRoot = new();
        private readonly string _filePath;

        public CloudAccountRepository()
            : this(Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "ElbeVex",
                "cloud_accounts.json"))
        {
        }

        public CloudAccountRepository(string filePath)
        {
            if (string.IsNullOrWhiteSpace(filePath))
                throw new ArgumentException("Cloud account file path cannot be null or empty.", nameof(filePath));

            _filePath = filePath;
        }

        /// <summary>
        /// Ids compare case-insensitively. A null or blank id returns null without touching the
        /// file.
        /// </summary>
        public CloudAccount? GetAccountById(string? accountId)
        {
            if (string.IsNullOrWhiteSpace(accountId))
                return null;

            return LoadAccounts().FirstOrDefault(a =>
                string.Equals(a.AccountId, accountId, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>All accounts of a provider, inactive ones included, in the order they were added.</summary>
        public List<CloudAccount> GetAccountsByProvider(ProviderType providerType)
        {
            return LoadAccounts().Where(a => a.ProviderType == providerType).ToList();
        }

        /// <summary>Active accounts of a provider in the order they were added (the newest last).</summary>
        public List<CloudAccount> GetActiveAccountsByProvider(ProviderType providerType)
        {
            return LoadAccounts().Where(a => a.ProviderType == providerType && a.IsActive).ToList();
        }

        /// <summary>
        /// Replaces the first stored account with the same id (case-insensitive) in its existing
        /// position, or appends it if none matches. The account is written in the state it has at
        /// the time of the call.
        /// </summary>
        public void AddOrUpdateAccount(CloudAccount account)
        {
            if (account == null)
                throw new ArgumentNullException(nameof(account));

            MutateAccounts(accounts =>
            {
                int index = accounts.FindIndex(a =>
                    string.Equals(a.AccountId, account.AccountId, StringComparison.OrdinalIgnoreCase));

                if (index >= 0)
                    accounts[index] = account;
                else
                    accounts.Add(account);
            });
        }

        /// <summary>
        /// Removes every account with the id, not just the first. An unknown id still rewrites the
        /// file, unchanged.
        /// </summary>
        public void DeleteAccount(string accountId)
        {
            MutateAccounts(accounts => accounts.RemoveAll(a =>
                string.Equals(a.AccountId, accountId, StringComparison.OrdinalIgnoreCase)));
        }

        public void DeleteAccountByTokenFolderName(string tokenFolderName)
        {
            // A blank folder name returns without opening or writing the file.
            if (string.IsNullOrWhiteSpace(tokenFolderName))
                return;

            MutateAccounts(accounts => accounts.RemoveAll(a =>
                string.Equals(a.TokenFolderName, tokenFolderName, StringComparison.OrdinalIgnoreCase)));
        }

        /// <summary>
        /// Stores an inactive placeholder whose TokenFolderName is already fixed, so token files can
        /// be placed before the sign-in completes.
        /// </summary>
        public CloudAccount CreateNewAccount(ProviderType providerType)
        {
            // The "N" format gives 32 hex digits with no hyphens. TokenFolderName and
            // CredentialKey are both the lower-case provider name, an underscore and this id.
            var accountId = Guid.NewGuid().ToString("N");
            var account = new CloudAccount
            {
                AccountId = accountId,
                ProviderType = providerType,
                IsActive = false,
                TokenFolderName = $"{providerType.ToString().ToLowerInvariant()}_{accountId}",
                CredentialKey = $"{providerType.ToString().ToLowerInvariant()}_{accountId}"
            };

            MutateAccounts(accounts => accounts.Add(account));
            return account;
        }

        private List<CloudAccount> LoadAccounts()
        {
            lock (SyncRoot)
            {
                // A missing file reads as an empty list; only a change creates the file.
                if (!File.Exists(_filePath))
                    return new List<CloudAccount>();

                using var stream = OpenWithRetry(FileMode.Open, FileAccess.Read, FileShare.Read);
                return Read(stream);
            }
        }

        private void MutateAccounts(Action<List<CloudAccount>> change)
        {
            lock (SyncRoot)
            {
                // GetFullPath runs first so that a bare file name still yields a directory.
                // CreateDirectory does nothing if the directory already exists.
                var directory = Path.GetDirectoryName(Path.GetFullPath(_filePath));
                if (!string.IsNullOrEmpty(directory))
                    Directory.CreateDirectory(directory);

                // OpenOrCreate with FileShare.None means a new file reads as empty and no other
                // handle can open the file until this write finishes.
                using var stream = OpenWithRetry(FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);
                var accounts = Read(stream);
                change(accounts);

                var bytes = new UTF8Encoding(false).GetBytes(JsonConvert.SerializeObject(accounts, Formatting.Indented));
                // Read has already rewound to position 0, so truncating and writing replaces the
                // whole file. Flush(true) pushes the data to disk before the handle is released.
                stream.SetLength(0);
                stream.Write(bytes, 0, bytes.Length);
                stream.Flush(true);
            }
        }

        private static List<CloudAccount> Read(FileStream stream)
        {
            // leaveOpen keeps the FileStream usable for the rewrite in MutateAccounts.
            // Byte-order-mark detection is on, so a file written with a BOM is also read.
            using var reader = new StreamReader(stream, Encoding.UTF8, true, 4096, leaveOpen: true);
            var json = reader.ReadToEnd();
            stream.Position = 0;

            if (string.IsNullOrWhiteSpace(json))
                return new List<CloudAccount>();

            // A JSON null yields an empty list, and null entries in the array are dropped.
            var accounts = JsonConvert.DeserializeObject<List<CloudAccount>>(json) ?? new List<CloudAccount>();
            accounts.RemoveAll(a => a == null);
            return accounts;
        }

        /// <summary>
        /// Makes up to 50 attempts with 49 waits of 100 ms between them. The 50th failure is
        /// rethrown, and a missing file or directory is rethrown at once.
        /// </summary>
        private FileStream OpenWithRetry(FileMode mode, FileAccess access, FileShare share)
        {
            // The other process may hold the file for a moment while it writes.
            for (int attempt = 1; ; attempt++)
            {
                try
                {
                    return new FileStream(_filePath, mode, access, share);
                }
                catch (IOException ex) when (attempt < 50 && ex is not FileNotFoundException && ex is not DirectoryNotFoundException)
                {
                    Thread.Sleep(100);
                }
            }
        }
    }
}
