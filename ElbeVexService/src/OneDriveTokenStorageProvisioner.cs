using ElbeVex.Core;
using Microsoft.Extensions.Logging;
using Microsoft.Identity.Client;
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ElbeVex.Service
{
    /// <summary>
    /// OneDrive accounts are signed in by the App (MSAL, interactive), which leaves one MSAL v3 token cache per account in
    /// CommonApplicationData\ElbeVex\OneDriveTokens\{TokenFolderName}\msal.cache. The Service only reads that cache and
    /// acquires tokens silently; tokens MSAL refreshes are written back to the same file in the same format.
    /// </summary>
    public class OneDriveTokenStorageProvisioner
    {
        // The App's registration, authority, redirect URI and scopes (OneDriveOAuthHelper), so both read the same cache entries.
        private const string ClientId = "YOUR_CLIENT_ID";
        private const string RedirectUri = "http://localhost:8080/authorize/";
        private const string LoginHost = "login.microsoftonline.com";
        private static readonly string[] Scopes = { "https://graph.microsoft.com/Files.ReadWrite.All", "offline_access" };
        private static readonly object CacheFileLock = new();

        private readonly ILogger<OneDriveTokenStorageProvisioner> _logger;
        private readonly string _tokenRoot;
        private readonly IMsalHttpClientFactory? _httpClientFactory;

        public OneDriveTokenStorageProvisioner(ILogger<OneDriveTokenStorageProvisioner> logger)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _tokenRoot = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex", "OneDriveTokens");

            // MSAL accepts only https authorities, so a different sign-in address (ELBEVEX_MS_LOGIN_URL) is applied to
            // the requests MSAL sends to the Microsoft sign-in host.
            var loginUrl = Environment.GetEnvironmentVariable("ELBEVEX_MS_LOGIN_URL");
            if (!string.IsNullOrWhiteSpace(loginUrl))
            {
                _httpClientFactory = new LoginHttpClientFactory(new Uri(loginUrl));
            }
        }

        public string EnsureAccountCacheFile(CloudAccount account)
        {
            if (account == null)
            {
                throw new ArgumentNullException(nameof(account));
            }

            if (string.IsNullOrWhiteSpace(account.TokenFolderName))
            {
                throw new InvalidOperationException("Cloud account is missing TokenFolderName.");
            }

            string folder = Path.Combine(_tokenRoot, account.TokenFolderName);
            SecureServiceDirectoryProvisioner.EnsureDirectoryWithAccess(folder, _logger, "OneDrive token folder");
            return Path.Combine(folder, "msal.cache");
        }

        /// <summary>
        /// Silent only: a service cannot show a sign-in. No cached sign-in, or one Microsoft no longer accepts, ends in
        /// MsalUiRequiredException (the account must be re-linked in the App).
        /// </summary>
        public async Task<AuthenticationResult> AcquireTokenSilentAsync(CloudAccount account, CancellationToken cancellationToken = default)
        {
            var pca = CreateClient(EnsureAccountCacheFile(account));
            var cachedAccount = (await pca.GetAccountsAsync()).FirstOrDefault()
                ?? throw new MsalUiRequiredException(MsalError.UserNullError, $"No OneDrive sign-in is cached for account '{account.AccountId}'. Re-link the account in the App.");

            return await pca.AcquireTokenSilent(Scopes, cachedAccount).ExecuteAsync(cancellationToken);
        }

        /// <summary>Signs the account out as the App does: accounts removed from the cache, then the token folder deleted.</summary>
        public async Task SignOutAsync(CloudAccount account)
        {
            string cacheFilePath = EnsureAccountCacheFile(account);
            var pca = CreateClient(cacheFilePath);
            foreach (var cachedAccount in (await pca.GetAccountsAsync()).ToList())
            {
                await pca.RemoveAsync(cachedAccount);
            }

            lock (CacheFileLock)
            {
                Directory.Delete(Path.GetDirectoryName(cacheFilePath)!, true);
            }
        }

        private IPublicClientApplication CreateClient(string cacheFilePath)
        {
            var builder = PublicClientApplicationBuilder.Create(ClientId)
                .WithAuthority(AzureCloudInstance.AzurePublic, "common", true)
                .WithRedirectUri(RedirectUri);
            if (_httpClientFactory != null)
            {
                builder = builder.WithHttpClientFactory(_httpClientFactory);
            }

            var pca = builder.Build();

            // The App may write the file at any time: read while it is open elsewhere, replace it in one step.
            pca.UserTokenCache.SetBeforeAccess(args =>
            {
                lock (CacheFileLock)
                {
                    if (!File.Exists(cacheFilePath))
                    {
                        return;
                    }

                    using var stream = new FileStream(cacheFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete);
                    using var buffer = new MemoryStream();
                    stream.CopyTo(buffer);
                    if (buffer.Length > 0)
                    {
                        args.TokenCache.DeserializeMsalV3(buffer.ToArray());
                    }
                }
            });

            pca.UserTokenCache.SetAfterAccess(args =>
            {
                if (!args.HasStateChanged)
                {
                    return;
                }

                lock (CacheFileLock)
                {
                    string tempPath = cacheFilePath + ".tmp";
                    File.WriteAllBytes(tempPath, args.TokenCache.SerializeMsalV3());
                    File.Move(tempPath, cacheFilePath, overwrite: true);
                }
            });

            return pca;
        }

        private sealed class LoginHttpClientFactory : IMsalHttpClientFactory
        {
            private readonly HttpClient _client;

            public LoginHttpClientFactory(Uri loginUrl)
            {
                _client = new HttpClient(new LoginAddressHandler(loginUrl) { InnerHandler = new HttpClientHandler() });
            }

            public HttpClient GetHttpClient() => _client;
        }

        private sealed class LoginAddressHandler : DelegatingHandler
        {
            private readonly Uri _loginUrl;

            public LoginAddressHandler(Uri loginUrl)
            {
                _loginUrl = loginUrl;
            }

            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
            {
                if (string.Equals(request.RequestUri?.Host, LoginHost, StringComparison.OrdinalIgnoreCase))
                {
                    request.RequestUri = new Uri(_loginUrl, request.RequestUri!.PathAndQuery);
                }

                return base.SendAsync(request, cancellationToken);
            }
        }
    }
}
