/*
 * Shared OAuth and Drive client setup. Endpoint addresses come from environment variables, with
 * Google's standard addresses as defaults. The client secret is an encrypted resource of the Core
 * assembly that is decrypted into memory. CreateFlow combines these with the fixed scopes and a
 * file token store in the given folder, and CreateDriveService builds a Drive client that
 * authenticates through a given credential.
 */
using ElbeVex.Core;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Auth.OAuth2.Flows;
using Google.Apis.Drive.v3;
using Google.Apis.Http;
using Google.Apis.Services;
using Google.Apis.Util.Store;
using System;
using System.IO;

namespace ElbeVex.Service
{
    /// <summary>
    /// Builds the Google OAuth flow the Service and the App share: the client secret embedded (encrypted) in the Core
    /// assembly, the same scopes and a FileDataStore per token folder. The Google addresses are settings
    /// (ELBEVEX_GOOGLE_AUTH_URL, ELBEVEX_GOOGLE_TOKEN_URL, ELBEVEX_GOOGLE_REVOKE_URL, ELBEVEX_GOOGLE_DRIVE_URL).
    /// </summary>
    public static class GoogleOAuthFlowFactory
    {
        /// <summary>
        /// Manifest resource name looked up in the assembly that defines EncryptionHelper.
        /// </summary>
        private const string ClientSecretResourceName = "ElbeVex.Core.client_secret.bin";

        public const string ApplicationName = "ElbeVex";

        /// <summary>
        /// Scopes requested at consent: access to files the app uses, the app-data folder, and the
        /// user's email address.
        /// </summary>
        public static readonly string[] Scopes =
        {
            DriveService.Scope.DriveFile,
            DriveService.Scope.DriveAppdata,
            "https://www.googleapis.com/auth/userinfo.email"
        };

        /// <summary>
        /// Each property reads its variable on every access, so a changed setting applies to the
        /// next flow or client built.
        /// </summary>
        public static string AuthorizationServerUrl => Setting("ELBEVEX_GOOGLE_AUTH_URL", GoogleAuthConsts.OidcAuthorizationUrl);

        public static string TokenServerUrl => Setting("ELBEVEX_GOOGLE_TOKEN_URL", GoogleAuthConsts.OidcTokenUrl);

        public static string RevokeTokenUrl => Setting("ELBEVEX_GOOGLE_REVOKE_URL", GoogleAuthConsts.RevokeTokenUrl);

        public static string DriveBaseUri => Setting("ELBEVEX_GOOGLE_DRIVE_URL", "https://www.googleapis.com/drive/v3/");

        /// <summary>
        /// Copies the whole resource into memory and decrypts it in one call; the returned stream
        /// starts at position 0 and the caller disposes it.
        /// </summary>
        public static Stream GetDecryptedSecretStream()
        {
            var coreAssembly = typeof(EncryptionHelper).Assembly;

            using var resourceStream = coreAssembly.GetManifestResourceStream(ClientSecretResourceName)
                ?? throw new FileNotFoundException("Resource not found in Core assembly.", ClientSecretResourceName);

            using var buffer = new MemoryStream();
            resourceStream.CopyTo(buffer);

            return new MemoryStream(EncryptionHelper.Decrypt(buffer.ToArray()));
        }

        /// <summary>
        /// The second FileDataStore argument makes dataStoreDirectory a full path rather than a
        /// folder name under the user's application data.
        /// </summary>
        public static GoogleAuthorizationCodeFlow CreateFlow(Stream clientSecretStream, string dataStoreDirectory)
        {
            var initializer = new FlowInitializer(AuthorizationServerUrl, TokenServerUrl, RevokeTokenUrl)
            {
                ClientSecrets = GoogleClientSecrets.FromStream(clientSecretStream).Secrets,
                Scopes = Scopes,
                DataStore = new FileDataStore(dataStoreDirectory, true)
            };

            return new GoogleAuthorizationCodeFlow(initializer);
        }

        public static DriveService CreateDriveService(IConfigurableHttpClientInitializer credential)
        {
            return new DriveService(new BaseClientService.Initializer
            {
                HttpClientInitializer = credential,
                ApplicationName = ApplicationName,
                BaseUri = DriveBaseUri
            });
        }

        /// <summary>
        /// Lets the endpoint addresses from the settings be passed to the base initializer's
        /// constructor.
        /// </summary>
        private sealed class FlowInitializer : GoogleAuthorizationCodeFlow.Initializer
        {
            public FlowInitializer(string authorizationServerUrl, string tokenServerUrl, string revokeTokenUrl)
                : base(authorizationServerUrl, tokenServerUrl, revokeTokenUrl)
            {
            }
        }

        /// <summary>
        /// A missing or blank variable falls back to the default; set values are trimmed.
        /// </summary>
        private static string Setting(string name, string defaultValue)
        {
            var value = Environment.GetEnvironmentVariable(name);
            return string.IsNullOrWhiteSpace(value) ? defaultValue : value.Trim();
        }
    }
}
