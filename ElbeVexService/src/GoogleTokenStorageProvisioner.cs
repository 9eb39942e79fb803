/*
 * Maps a linked Google account to its token folder under the machine-wide application data folder.
 * GetAccountTokenDirectory only computes the path, after checking that the account has sign-in
 * data. EnsureAccountTokenDirectory additionally prepares each folder level with the access rules
 * of SecureServiceDirectoryProvisioner, working outward in.
 */
using ElbeVex.Core;
using Microsoft.Extensions.Logging;
using System;
using System.IO;

namespace ElbeVex.Service
{
    /// <summary>
    /// Provides the per-account Google token folder shared with the App:
    /// CommonApplicationData\ElbeVex\GoogleTokens\{TokenFolderName}, readable and writable by Users.
    /// </summary>
    public class GoogleTokenStorageProvisioner
    {
        /// <summary>
        /// Computed once per process from the common application data folder.
        /// </summary>
        private static readonly string AppDataPath =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex");

        private static readonly string GoogleTokenRootPath = Path.Combine(AppDataPath, "GoogleTokens");

        private readonly ILogger<GoogleTokenStorageProvisioner> _logger;

        public GoogleTokenStorageProvisioner(ILogger<GoogleTokenStorageProvisioner> logger)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
        }

        public string GetAccountTokenDirectory(CloudAccount account)
        {
            if (account == null)
                throw new ArgumentNullException(nameof(account));

            // Both values are required: the folder name locates the token store, and the
            // credential key names the token inside it.
            if (string.IsNullOrWhiteSpace(account.TokenFolderName) || string.IsNullOrWhiteSpace(account.CredentialKey))
                throw new InvalidOperationException($"Google account '{account.AccountId}' has no stored sign-in. Please sign in to Google Drive again.");

            return Path.Combine(GoogleTokenRootPath, account.TokenFolderName);
        }

        public string EnsureAccountTokenDirectory(CloudAccount account)
        {
            var accountDirectory = GetAccountTokenDirectory(account);

            // Levels are prepared from the outermost inward, so each parent is handled before its
            // child.
            SecureServiceDirectoryProvisioner.EnsureDirectoryWithAccess(AppDataPath, _logger, "Google token folder");
            SecureServiceDirectoryProvisioner.EnsureDirectoryWithAccess(GoogleTokenRootPath, _logger, "Google token folder");
            SecureServiceDirectoryProvisioner.EnsureDirectoryWithAccess(accountDirectory, _logger, "Google token folder");

            return accountDirectory;
        }
    }
}
