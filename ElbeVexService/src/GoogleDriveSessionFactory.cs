/*
 * Turns a CloudAccount into authenticated Drive access. CreateFlow makes sure the account's token
 * folder exists and builds an OAuth flow from the decrypted client secret. CreateCredentialAsync
 * reads the stored token through that flow's file store and refreshes it when stale, and
 * CreateDriveServiceAsync wraps the credential in a Drive client. Every call builds a new flow;
 * nothing is cached here.
 */
using ElbeVex.Core;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Auth.OAuth2.Flows;
using Google.Apis.Auth.OAuth2.Responses;
using Google.Apis.Drive.v3;
using Microsoft.Extensions.Logging;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace ElbeVex.Service
{
    /// <summary>
    /// Turns a linked Google account into an authenticated Drive client from the token the sign-in stored.
    /// Refreshed tokens are written back to the same token file the App uses.
    /// </summary>
    public class GoogleDriveSessionFactory
    {
        private readonly ILogger<GoogleDriveSessionFactory> _logger;
        private readonly GoogleTokenStorageProvisioner _tokenStorage;

        public GoogleDriveSessionFactory(ILogger<GoogleDriveSessionFactory> logger, GoogleTokenStorageProvisioner tokenStorage)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _tokenStorage = tokenStorage ?? throw new ArgumentNullException(nameof(tokenStorage));
        }

        /// <summary>
        /// EnsureAccountTokenDirectory throws when the account lacks a token folder name or
        /// credential key. The secret stream is read while the flow is built and disposed when this
        /// method returns.
        /// </summary>
        public GoogleAuthorizationCodeFlow CreateFlow(CloudAccount account)
        {
            var tokenDirectory = _tokenStorage.EnsureAccountTokenDirectory(account);

            using var stream = GoogleOAuthFlowFactory.GetDecryptedSecretStream();
            return GoogleOAuthFlowFactory.CreateFlow(stream, tokenDirectory);
        }

        public string GetTokenDirectory(CloudAccount account) => _tokenStorage.GetAccountTokenDirectory(account);

        public async Task<UserCredential> CreateCredentialAsync(CloudAccount account, CancellationToken cancellationToken = default)
        {
            var flow = CreateFlow(account);
            // Looks the token up under CredentialKey, the key the code exchange stored it under.
            var token = await flow.DataStore.GetAsync<TokenResponse>(account.CredentialKey);

            if (token == null)
                throw new InvalidOperationException($"No Google token is stored for account '{account.Email}'. Please sign in to Google Drive again.");

            var credential = new UserCredential(flow, account.CredentialKey, token);
            // A stale token is refreshed up front so a failure shows up as a clear sign-in message
            // here rather than inside a later Drive request; the refreshed token is saved through
            // the flow's data store.
            if (credential.Token.IsStale)
            {
                _logger.LogInformation("Refreshing Google token for account {AccountId}.", account.AccountId);

                if (!await credential.RefreshTokenAsync(cancellationToken))
                    throw new InvalidOperationException($"The Google token of account '{account.Email}' could not be refreshed. Please sign in to Google Drive again.");
            }

            return credential;
        }

        public async Task<DriveService> CreateDriveServiceAsync(CloudAccount account, CancellationToken cancellationToken = default)
        {
            return GoogleOAuthFlowFactory.CreateDriveService(await CreateCredentialAsync(account, cancellationToken));
        }
    }
}
