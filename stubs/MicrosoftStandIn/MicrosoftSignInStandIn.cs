// Stand-in for Microsoft sign-in (NOT Microsoft code): a plain OAuth 2.0 authorization-code server with PKCE.
// GET  /{tenant}/oauth2/v2.0/authorize -> redirects to redirect_uri with a one-time code for the login_hint user
// POST /{tenant}/oauth2/v2.0/token     -> authorization_code / refresh_token grants; unknown, used or revoked codes
//                                          and refresh tokens get invalid_grant (MSAL: MsalUiRequiredException)
// Grants are kept in <stateDir>/signin.json. SignInAsync does what the App's OneDrive link does (MSAL with the App's
// client id, authority and cache format), so it leaves OneDriveTokens/<TokenFolderName>/msal.cache and the
// cloud_accounts.json entry; MSAL's requests for login.microsoftonline.com are sent to this stand-in.
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Web;
using ElbeVex.Core;
using Microsoft.Identity.Client;
using Microsoft.Identity.Client.Extensibility;

namespace ElbeVex.Stubs.MicrosoftStandIn;

/// <summary>
/// Serves the authorize and token endpoints of an OAuth 2.0 authorization-code flow with PKCE.
/// One-time codes are held in memory, and grants with their refresh and access tokens are kept in a
/// JSON file. It can also drive a real MSAL client against itself so that the App's signed-in state
/// is left on disk.
/// </summary>
internal sealed class MicrosoftSignInStandIn
{
    public sealed class Grant
    {
        public string Email { get; set; } = "";
        public string ObjectId { get; set; } = "";
        public string ClientId { get; set; } = "";
        public string Scope { get; set; } = "";
        public string RefreshToken { get; set; } = "";
        public bool Revoked { get; set; }
        public Dictionary<string, DateTime> AccessTokens { get; set; } = new();
    }

    public sealed class State
    {
        public string TenantId { get; set; } = Guid.NewGuid().ToString();
        public List<Grant> Grants { get; set; } = new();
    }

    private sealed record PendingCode(string Email, string ClientId, string RedirectUri, string Scope, string Challenge);

    private static readonly string[] ReservedScopes = { "openid", "profile", "offline_access" };
    private readonly object _gate = new();
    private readonly string _statePath;
    private readonly string _baseUrl;
    private readonly int _accessTokenSeconds;
    private readonly Dictionary<string, PendingCode> _codes = new();
    private readonly State _state;

    public MicrosoftSignInStandIn(string statePath, string baseUrl, int accessTokenSeconds)
    {
        _statePath = statePath;
        _baseUrl = baseUrl;
        _accessTokenSeconds = accessTokenSeconds;
        _state = File.Exists(statePath) ? JsonSerializer.Deserialize<State>(File.ReadAllText(statePath)) ?? new() : new();
    }

    public bool TryHandle(HttpListenerContext ctx, string path)
    {
        if (path.EndsWith("/oauth2/v2.0/authorize", StringComparison.Ordinal) && ctx.Request.HttpMethod == "GET")
            Authorize(ctx);
        else if (path.EndsWith("/oauth2/v2.0/token", StringComparison.Ordinal) && ctx.Request.HttpMethod == "POST")
            Token(ctx);
        else
            return false;
        return true;
    }

    /// <summary>The user an access token was issued to, or null when it is unknown, expired or revoked.</summary>
    public string? ValidateAccessToken(string token)
    {
        lock (_gate)
        {
            var grant = _state.Grants.FirstOrDefault(g => !g.Revoked && g.AccessTokens.ContainsKey(token));
            return grant != null && grant.AccessTokens[token] > DateTime.UtcNow ? grant.Email : null;
        }
    }

    public void Revoke(string email)
    {
        lock (_gate)
        {
            foreach (var grant in _state.Grants.Where(g => string.Equals(g.Email, email, StringComparison.OrdinalIgnoreCase)))
                grant.Revoked = true;
            MicrosoftStandInServer.SaveJson(_statePath, _state);
        }
    }

    private void Authorize(HttpListenerContext ctx)
    {
        var q = ctx.Request.QueryString;
        var redirectUri = q["redirect_uri"];
        var email = q["login_hint"];
        // Any non-empty client_id and redirect_uri are accepted here, whereas Microsoft's real
        // endpoint rejects a client id that has no app registration and a redirect URI that is not
        // registered for it.
        if (q["response_type"] != "code" || string.IsNullOrEmpty(q["client_id"]) || string.IsNullOrEmpty(redirectUri) ||
            q["code_challenge_method"] != "S256" || string.IsNullOrEmpty(q["code_challenge"]))
        {
            WriteOAuthError(ctx.Response, "invalid_request", "AADSTS900144: response_type, client_id, redirect_uri and an S256 code_challenge are required.");
            return;
        }
        if (string.IsNullOrWhiteSpace(email))
        {
            // This stand-in has no sign-in page: the user is named by login_hint.
            WriteOAuthError(ctx.Response, "invalid_request", "login_hint is required by this stand-in.");
            return;
        }

        var code = MicrosoftStandInServer.NewId(32);
        lock (_gate)
            _codes[code] = new PendingCode(email.Trim(), q["client_id"]!, redirectUri!, q["scope"] ?? "", q["code_challenge"]!);

        var location = redirectUri + (redirectUri!.Contains('?') ? "&" : "?") +
                       "code=" + Uri.EscapeDataString(code) + "&state=" + Uri.EscapeDataString(q["state"] ?? "");
        ctx.Response.StatusCode = 302;
        ctx.Response.RedirectLocation = location;
    }

    private void Token(HttpListenerContext ctx)
    {
        string body;
        using (var reader = new StreamReader(ctx.Request.InputStream, Encoding.UTF8))
            body = reader.ReadToEnd();
        var form = HttpUtility.ParseQueryString(body);
        var clientId = form["client_id"] ?? "";

        lock (_gate)
        {
            Grant? grant;
            if (form["grant_type"] == "authorization_code")
            {
                var code = form["code"] ?? "";
                // A code here stays valid until it is used once, with no time limit, whereas the
                // real service lets authorization codes expire after a short time.
                if (!_codes.Remove(code, out var pending) || pending.ClientId != clientId || pending.RedirectUri != form["redirect_uri"] ||
                    Base64UrlSha256(form["code_verifier"] ?? "") != pending.Challenge)
                {
                    WriteOAuthError(ctx.Response, "invalid_grant", "AADSTS70008: The provided authorization code or verifier is invalid or has expired.");
                    return;
                }
                var objectId = _state.Grants.FirstOrDefault(g => string.Equals(g.Email, pending.Email, StringComparison.OrdinalIgnoreCase))?.ObjectId
                               ?? Guid.NewGuid().ToString();
                grant = new Grant { Email = pending.Email, ObjectId = objectId, ClientId = clientId, Scope = ResourceScopes(pending.Scope) };
                _state.Grants.Add(grant);
            }
            else if (form["grant_type"] == "refresh_token")
            {
                grant = _state.Grants.FirstOrDefault(g => g.RefreshToken == form["refresh_token"] && g.ClientId == clientId);
                if (grant == null || grant.Revoked)
                {
                    WriteOAuthError(ctx.Response, "invalid_grant", "AADSTS70000: The provided grant has expired due to it being revoked, a fresh auth token is needed.");
                    return;
                }
            }
            else
            {
                WriteOAuthError(ctx.Response, "unsupported_grant_type", "AADSTS70003: The app requested an unsupported grant type.");
                return;
            }

            grant.RefreshToken = MicrosoftStandInServer.NewId(48);
            var accessToken = MicrosoftStandInServer.NewId(40);
            foreach (var expired in grant.AccessTokens.Where(t => t.Value < DateTime.UtcNow).Select(t => t.Key).ToList())
                grant.AccessTokens.Remove(expired);
            grant.AccessTokens[accessToken] = DateTime.UtcNow.AddSeconds(_accessTokenSeconds);
            MicrosoftStandInServer.SaveJson(_statePath, _state);

            MicrosoftStandInServer.WriteJson(ctx.Response, 200, new JsonObject
            {
                ["token_type"] = "Bearer",
                ["scope"] = grant.Scope,
                ["expires_in"] = _accessTokenSeconds,
                ["ext_expires_in"] = _accessTokenSeconds,
                ["access_token"] = accessToken,
                ["refresh_token"] = grant.RefreshToken,
                ["id_token"] = IdToken(grant),
                ["client_info"] = MicrosoftStandInServer.Base64Url(JsonSerializer.SerializeToUtf8Bytes(
                    new { uid = grant.ObjectId, utid = _state.TenantId }))
            });
        }
    }

    /// <summary>An unsigned ID token with the claims MSAL reads for the account.</summary>
    private string IdToken(Grant grant)
    {
        var now = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
        // The token is unsigned, with alg none, whereas ID tokens from the real Microsoft identity
        // platform are signed with Microsoft's keys.
        var header = MicrosoftStandInServer.Base64Url(Encoding.UTF8.GetBytes("{\"typ\":\"JWT\",\"alg\":\"none\"}"));
        var payload = MicrosoftStandInServer.Base64Url(JsonSerializer.SerializeToUtf8Bytes(new Dictionary<string, object>
        {
            ["aud"] = grant.ClientId, ["iss"] = $"{_baseUrl}/{_state.TenantId}/v2.0", ["iat"] = now, ["nbf"] = now, ["exp"] = now + 3600,
            ["name"] = grant.Email, ["oid"] = grant.ObjectId, ["preferred_username"] = grant.Email, ["sub"] = grant.ObjectId,
            ["tid"] = _state.TenantId, ["ver"] = "2.0"
        }));
        return header + "." + payload + ".";
    }

    private static string ResourceScopes(string scope) =>
        string.Join(' ', scope.Split(' ', StringSplitOptions.RemoveEmptyEntries).Where(s => !ReservedScopes.Contains(s)));

    private static string Base64UrlSha256(string verifier) =>
        MicrosoftStandInServer.Base64Url(SHA256.HashData(Encoding.ASCII.GetBytes(verifier)));

    private static void WriteOAuthError(HttpListenerResponse response, string error, string description) =>
        MicrosoftStandInServer.WriteJson(response, 400, new JsonObject
        {
            ["error"] = error,
            ["error_description"] = description,
            ["timestamp"] = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ssZ")
        });

    // ---- The App's side of a OneDrive link, done through real MSAL against this stand-in ----

    private const string ClientId = "YOUR_CLIENT_ID";
    private const string RedirectUri = "http://localhost:8080/authorize/";
    private static readonly string[] Scopes = { "https://graph.microsoft.com/Files.ReadWrite.All", "offline_access" };

    /// <summary>
    /// Links a OneDrive account the way the App's LinkNewAccountAsync does: placeholder account first, MSAL
    /// interactive sign-in into dataFolder/OneDriveTokens/&lt;TokenFolderName&gt;/msal.cache (MsalV3), then the account's
    /// email from the cache, FinalizeLink, IsActive and cloud_accounts.json. The "browser" follows the stand-in's
    /// authorize redirect for the login_hint user.
    /// </summary>
    public static async Task<CloudAccount> SignInAsync(string loginUrl, string dataFolder, string email)
    {
        var repo = new CloudAccountRepository(Path.Combine(dataFolder, "cloud_accounts.json"));
        var account = repo.CreateNewAccount(ProviderType.OneDrive);
        var cachePath = Path.Combine(dataFolder, "OneDriveTokens", account.TokenFolderName!, "msal.cache");
        Directory.CreateDirectory(Path.GetDirectoryName(cachePath)!);

        var http = new HttpClient(new ToStandInHandler(new Uri(loginUrl)) { InnerHandler = new HttpClientHandler { AllowAutoRedirect = false } });
        var pca = PublicClientApplicationBuilder.Create(ClientId)
            .WithAuthority(AzureCloudInstance.AzurePublic, "common", true)
            .WithRedirectUri(RedirectUri)
            .WithHttpClientFactory(new FixedHttpClientFactory(http))
            .Build();
        pca.UserTokenCache.SetBeforeAccess(args =>
        {
            if (File.Exists(cachePath)) args.TokenCache.DeserializeMsalV3(File.ReadAllBytes(cachePath));
        });
        pca.UserTokenCache.SetAfterAccess(args =>
        {
            if (args.HasStateChanged) File.WriteAllBytes(cachePath, args.TokenCache.SerializeMsalV3());
        });

        try
        {
            await pca.AcquireTokenInteractive(Scopes).WithLoginHint(email).WithCustomWebUi(new RedirectFollowingBrowser(http)).ExecuteAsync();
            var signedIn = (await pca.GetAccountsAsync()).First().Username;
            account.FinalizeLink(signedIn);
            account.IsActive = true;
            repo.AddOrUpdateAccount(account);
            return account;
        }
        catch
        {
            repo.DeleteAccountByTokenFolderName(account.TokenFolderName!);
            throw;
        }
    }

    private sealed class FixedHttpClientFactory(HttpClient client) : IMsalHttpClientFactory
    {
        public HttpClient GetHttpClient() => client;
    }

    /// <summary>Sends requests meant for login.microsoftonline.com to the stand-in.</summary>
    private sealed class ToStandInHandler(Uri standIn) : DelegatingHandler
    {
        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            if (request.RequestUri!.Host == "login.microsoftonline.com")
                request.RequestUri = new Uri(standIn, request.RequestUri.PathAndQuery);
            return base.SendAsync(request, cancellationToken);
        }
    }

    private sealed class RedirectFollowingBrowser(HttpClient http) : ICustomWebUi
    {
        public async Task<Uri> AcquireAuthorizationCodeAsync(Uri authorizationUri, Uri redirectUri, CancellationToken cancellationToken)
        {
            using var response = await http.GetAsync(authorizationUri, cancellationToken);
            return response.Headers.Location ?? throw new InvalidOperationException(
                $"Sign-in page answered {(int)response.StatusCode}: {await response.Content.ReadAsStringAsync(cancellationToken)}");
        }
    }
}
