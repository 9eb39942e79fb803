/*
 * Runs a one-time Google sign-in that first lands the OAuth token in a shared staging folder, then
 * moves it into a per-account folder linked to a stored cloud account record.
 * GetManualAuthUrlAsync builds the consent URL. After the user comes back with a code,
 * ExchangeCodeAndCreateOrUpdateAccountAsync trades the code for a token saved under a fixed
 * staging key. It then reads the user's email through the Drive About endpoint, matches an active
 * Google Drive account or creates one, copies the token under that account's credential key, saves
 * the account and deletes the staging folder.
 */
using ElbeVex.Core;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Auth.OAuth2.Requests;
using Google.Apis.Auth.OAuth2.Flows;
using Google.Apis.Drive.v3;
using Google.Apis.Services;
using Microsoft.Extensions.Logging;
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Threading;

namespace ElbeVex.Service
{
    public class GoogleDriveAuthBootstrapService
    {
        private readonly ILogger<GoogleDriveAuthBootstrapService> _logger;
        private readonly CloudAccountRepository _cloudAccountRepository;

        /// <summary>
        /// Machine-wide application data folder, so every user and service on the host resolves the
        /// same token location.
        /// </summary>
        private static readonly string AppDataPath =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex");

        private static readonly string GoogleTokenRootPath =
            Path.Combine(AppDataPath, "GoogleTokens");

        /// <summary>
        /// The staging token is written and read under this one key, so the exchange and both later
        /// reads must use it.
        /// </summary>
        private const string BootstrapUserKey = "google_bootstrap";

        public GoogleDriveAuthBootstrapService(
            ILogger<GoogleDriveAuthBootstrapService> logger,
            CloudAccountRepository cloudAccountRepository)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _cloudAccountRepository = cloudAccountRepository ?? throw new ArgumentNullException(nameof(cloudAccountRepository));

            // Root folders are provisioned up front so URL generation and exchange find them in
            // place.
            EnsureTokenRootFolder();
        }

        public Task<string> GetManualAuthUrlAsync()
        {
            try
            {
                using var stream = GoogleOAuthFlowFactory.GetDecryptedSecretStream();
                var flow = GoogleOAuthFlowFactory.CreateFlow(stream, GetBootstrapTokenDirectory());

                // The redirect URI must match the one passed at exchange time, since the OAuth
                // token endpoint rejects a code redeemed with a different redirect.
                return Task.FromResult(flow.CreateAuthorizationCodeRequest("http://localhost:8080/").Build().ToString());
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Failed to generate Google auth URL.");
                throw CloudStorageException.Wrap(ex);
            }
        }

        public async Task<CloudAccount> ExchangeCodeAndCreateOrUpdateAccountAsync(string code)
        {
            // A blank code is rejected before any folder is touched; this exception is thrown
            // outside the try, so it is not wrapped.
            if (string.IsNullOrWhiteSpace(code))
                throw new ArgumentException("Authorization code is required.", nameof(code));

            var bootstrapDir = GetBootstrapTokenDirectory();

            try
            {
                // Root folders are provisioned again before the staging folder, which sits inside
                // them.
                EnsureTokenRootFolder();

                SecureServiceDirectoryProvisioner.EnsureDirectoryWithAccess(
                    bootstrapDir,
                    _logger,
                    "Google token folder");

                using (var stream = GoogleOAuthFlowFactory.GetDecryptedSecretStream())
                {
                    var bootstrapFlow = GoogleOAuthFlowFactory.CreateFlow(stream, bootstrapDir);

                    // The library stores the resulting token in the flow's data store under
                    // BootstrapUserKey, which the two staging reads below depend on.
                    await bootstrapFlow.ExchangeCodeForTokenAsync(
                        BootstrapUserKey,
                        code,
                        "http://localhost:8080/",
                        CancellationToken.None);
                }

                var email = await GetEmailFromBootstrapAsync(bootstrapDir);
                // GetEmailFromBootstrapAsync already falls back to the same placeholder, so an
                // unknown email always ends up as that text and can match an existing account
                // carrying it.
                if (string.IsNullOrWhiteSpace(email))
                    email = "Unknown Account";

                var existingGoogleAccounts = _cloudAccountRepository.GetActiveAccountsByProvider(ProviderType.GoogleDrive);

                // Matching ignores letter case, so two emails that differ only in case resolve to
                // the same account.
                var existingAccount = existingGoogleAccounts.FirstOrDefault(a =>
                    !string.IsNullOrWhiteSpace(a.Email) &&
                    a.Email.Equals(email, StringComparison.OrdinalIgnoreCase));

                CloudAccount finalAccount;

                if (existingAccount != null)
                {
                    finalAccount = existingAccount;

                    // An existing account keeps its folder name and key; they are only filled in
                    // when blank.
                    if (string.IsNullOrWhiteSpace(finalAccount.TokenFolderName))
                        finalAccount.TokenFolderName = BuildTokenFolderName(finalAccount.AccountId);

                    if (string.IsNullOrWhiteSpace(finalAccount.CredentialKey))
                        finalAccount.CredentialKey = BuildCredentialKey(finalAccount.AccountId);

                    finalAccount.ProviderType = ProviderType.GoogleDrive;
                    finalAccount.Email = email;
                    finalAccount.IsActive = true;
                }
                else
                {
                    // The "N" format gives 32 hex digits with no hyphens, so the folder becomes
                    // "google_" followed by those digits.
                    var newAccountId = Guid.NewGuid().ToString("N");

                    finalAccount = new CloudAccount
                    {
                        AccountId = newAccountId,
                        ProviderType = ProviderType.GoogleDrive,
                        Email = email,
                        IsActive = true,
                        TokenFolderName = BuildTokenFolderName(newAccountId),
                        CredentialKey = BuildCredentialKey(newAccountId)
                    };
                }

                // The token is copied before the account is saved. If the copy throws, the account
                // is not saved and the staging folder is left in place.
                await PersistBootstrapTokenIntoFinalAccountAsync(finalAccount, bootstrapDir);

                _cloudAccountRepository.AddOrUpdateAccount(finalAccount);

                // Cleanup runs only after the save, and a cleanup failure only logs a warning.
                SafeDeleteDirectory(bootstrapDir);

                _logger.LogInformation(
                    "Google account bootstrap completed successfully. AccountId={AccountId}, Email={Email}",
                    finalAccount.AccountId,
                    finalAccount.Email);

                return finalAccount;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Google bootstrap auth failed.");
                throw CloudStorageException.Wrap(ex);
            }
        }

        /// <summary>
        /// Reloads the staging token, refreshes it if needed, and asks the Drive About endpoint for
        /// the signed-in user's email.
        /// </summary>
        private async Task<string?> GetEmailFromBootstrapAsync(string bootstrapDir)
        {
            using var stream = GoogleOAuthFlowFactory.GetDecryptedSecretStream();

            var flow = GoogleOAuthFlowFactory.CreateFlow(stream, bootstrapDir);
            var token = await flow.DataStore.GetAsync<Google.Apis.Auth.OAuth2.Responses.TokenResponse>(BootstrapUserKey);

            // The outer catch wraps this exception like any other failure.
            if (token == null)
                throw new UnauthorizedAccessException("Bootstrap Google token was not found after exchange.");

            var credential = new UserCredential(flow, BootstrapUserKey, token);
            // A stale token is expired or close to expiry. Refreshing uses the refresh token so
            // the About call below is authorized.
            if (credential.Token.IsStale)
            {
                _logger.LogInformation("Refreshing bootstrap Google token...");
                await credential.RefreshTokenAsync(CancellationToken.None);
            }

            using var driveService = new DriveService(new BaseClientService.Initializer
            {
                HttpClientInitializer = credential,
                ApplicationName = "ElbeVex",
                BaseUri = GoogleOAuthFlowFactory.DriveBaseUri
            });

            var request = driveService.About.Get();
            // The field mask limits the response to the user's email address.
            request.Fields = "user(emailAddress)";
            var about = await request.ExecuteAsync();

            // A missing user or email yields the placeholder rather than null.
            return about?.User?.EmailAddress ?? "Unknown Account";
        }

        /// <summary>
        /// Copies the staging token into the account's own folder under its CredentialKey, leaving
        /// the staging copy for the caller to delete.
        /// </summary>
        private async Task PersistBootstrapTokenIntoFinalAccountAsync(CloudAccount finalAccount, string bootstrapDir)
        {
            if (string.IsNullOrWhiteSpace(finalAccount.TokenFolderName))
                throw new InvalidOperationException("Final account TokenFolderName is missing.");

            if (string.IsNullOrWhiteSpace(finalAccount.CredentialKey))
                throw new InvalidOperationException("Final account CredentialKey is missing.");

            // For account id "ab12" this is the token root joined with "google_ab12".
            var finalDir = Path.Combine(GoogleTokenRootPath, finalAccount.TokenFolderName);

            EnsureTokenRootFolder();
            SecureServiceDirectoryProvisioner.EnsureDirectoryWithAccess(finalDir, _logger, "Google token folder");

            Google.Apis.Auth.OAuth2.Responses.TokenResponse? bootstrapToken;

            using (var bootstrapSecretStream = GoogleOAuthFlowFactory.GetDecryptedSecretStream())
            {
                var bootstrapFlow = GoogleOAuthFlowFactory.CreateFlow(bootstrapSecretStream, bootstrapDir);
                bootstrapToken = await bootstrapFlow.DataStore.GetAsync<Google.Apis.Auth.OAuth2.Responses.TokenResponse>(BootstrapUserKey);
            }

            if (bootstrapToken == null)
                throw new UnauthorizedAccessException("Bootstrap token could not be loaded for final persistence.");

            using (var finalSecretStream = GoogleOAuthFlowFactory.GetDecryptedSecretStream())
            {
                var finalFlow = GoogleOAuthFlowFactory.CreateFlow(finalSecretStream, finalDir);
                await finalFlow.DataStore.StoreAsync(finalAccount.CredentialKey, bootstrapToken);
            }
        }

        private string GetBootstrapTokenDirectory()
        {
            // The leading underscore keeps this folder apart from the "google_" account folders in
            // the same root.
            return Path.Combine(GoogleTokenRootPath, "_bootstrap");
        }

        private void EnsureTokenRootFolder()
        {
            SecureServiceDirectoryProvisioner.EnsureDirectoryWithAccess(
                AppDataPath,
                _logger,
                "Google token folder");

            SecureServiceDirectoryProvisioner.EnsureDirectoryWithAccess(
                GoogleTokenRootPath,
                _logger,
                "Google token folder");
        }

        /// <summary>
        /// Both builders give the same string, so accounts created here use one value, for example
        /// "google_ab12", for both the folder name and the credential key.
        /// </summary>
        private static string BuildTokenFolderName(string accountId) => $"google_{accountId}";
        private static string BuildCredentialKey(string accountId) => $"google_{accountId}";

        /// <summary>
        /// Deletes recursively and turns any error into a warning, so a completed exchange is never
        /// reported as failed because of cleanup.
        /// </summary>
        private void SafeDeleteDirectory(string path)
        {
            try
            {
                if (Directory.Exists(path))
                    Directory.Delete(path, true);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Failed to clean up bootstrap token folder {Path}", path);
            }
        }
    }
}
