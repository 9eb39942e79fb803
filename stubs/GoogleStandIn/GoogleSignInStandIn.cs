// Stand-in for Google sign-in (NOT Google code): a plain OAuth 2.0 authorization-code server.
// GET  /o/oauth2/v2/auth  -> redirects to redirect_uri with a one-time code (user = login_hint or the configured user)
// POST /token             -> authorization_code / refresh_token grants; unknown, used or revoked codes/tokens get invalid_grant
// POST /revoke?token=...  -> revokes the grant the access or refresh token belongs to
// Grants are kept in <dataDir>/oauth.json so a restarted stand-in still knows the tokens it issued.
using System.Net;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Web;

namespace ElbeVex.Stubs.GoogleStandIn;

internal sealed class GoogleSignInStandIn
{
    private const int AccessTokenSeconds = 3600;

    public sealed class Grant
    {
        public string Email { get; set; } = "";
        public string ClientId { get; set; } = "";
        public string Scope { get; set; } = "";
        public string RefreshToken { get; set; } = "";
        public Dictionary<string, DateTime> AccessTokens { get; set; } = new();
    }

    private sealed record PendingCode(string Email, string ClientId, string RedirectUri, string Scope);

    private readonly object _gate = new();
    private readonly string _statePath;
    private readonly string _defaultEmail;
    private readonly Dictionary<string, PendingCode> _codes = new();
    private readonly List<Grant> _grants;

    public GoogleSignInStandIn(string statePath, string defaultEmail)
    {
        _statePath = statePath;
        _defaultEmail = defaultEmail;
        _grants = File.Exists(statePath)
            ? JsonSerializer.Deserialize<List<Grant>>(File.ReadAllText(statePath)) ?? new()
            : new();
    }

    /// <summary>Email of the user an unexpired access token was issued to, or null.</summary>
    public string? ResolveAccessToken(string accessToken)
    {
        lock (_gate)
        {
            var grant = _grants.FirstOrDefault(g => g.AccessTokens.TryGetValue(accessToken, out var expires) && expires > DateTime.UtcNow);
            return grant?.Email;
        }
    }

    public bool TryHandle(HttpListenerContext ctx, string path)
    {
        switch (path)
        {
            case "/o/oauth2/v2/auth": Authorize(ctx); return true;
            case "/token": Token(ctx); return true;
            case "/revoke": Revoke(ctx); return true;
            default: return false;
        }
    }

    private void Authorize(HttpListenerContext ctx)
    {
        var q = ctx.Request.QueryString;
        var clientId = q["client_id"];
        var redirectUri = q["redirect_uri"];
        if (q["response_type"] != "code" || string.IsNullOrEmpty(clientId) || string.IsNullOrEmpty(redirectUri))
        {
            GoogleStandInServer.WriteError(ctx.Response, 400, "invalid_request", "response_type=code, client_id and redirect_uri are required.");
            return;
        }

        var code = "4/" + GoogleStandInServer.NewId(40);
        lock (_gate)
            _codes[code] = new PendingCode(string.IsNullOrEmpty(q["login_hint"]) ? _defaultEmail : q["login_hint"]!, clientId, redirectUri, q["scope"] ?? "");

        var target = redirectUri + (redirectUri.Contains('?') ? "&" : "?") + "code=" + Uri.EscapeDataString(code)
            + (q["state"] != null ? "&state=" + Uri.EscapeDataString(q["state"]!) : "");
        ctx.Response.Redirect(target);
    }

    private void Token(HttpListenerContext ctx)
    {
        var form = HttpUtility.ParseQueryString(GoogleStandInServer.ReadBody(ctx.Request));
        var clientId = form["client_id"];
        Grant? grant = null;
        string? refreshToken = null;

        lock (_gate)
        {
            if (form["grant_type"] == "authorization_code")
            {
                var code = form["code"] ?? "";
                // A code stays valid here until it is redeemed or the process restarts, while
                // Google's codes expire within minutes.
                if (_codes.Remove(code, out var pending) && pending.ClientId == clientId && pending.RedirectUri == form["redirect_uri"])
                {
                    grant = new Grant { Email = pending.Email, ClientId = pending.ClientId, Scope = pending.Scope, RefreshToken = "1//" + GoogleStandInServer.NewId(60) };
                    _grants.Add(grant);
                    refreshToken = grant.RefreshToken;
                }
            }
            else if (form["grant_type"] == "refresh_token")
            {
                grant = _grants.FirstOrDefault(g => g.RefreshToken == form["refresh_token"] && g.ClientId == clientId);
            }
            else
            {
                GoogleStandInServer.WriteJson(ctx.Response, 400, new JsonObject { ["error"] = "unsupported_grant_type" });
                return;
            }

            if (grant == null)
            {
                GoogleStandInServer.WriteJson(ctx.Response, 400, new JsonObject
                {
                    ["error"] = "invalid_grant",
                    ["error_description"] = "Token has been expired or revoked."
                });
                return;
            }

            var accessToken = "ya29." + GoogleStandInServer.NewId(80);
            grant.AccessTokens = grant.AccessTokens.Where(t => t.Value > DateTime.UtcNow).ToDictionary(t => t.Key, t => t.Value);
            grant.AccessTokens[accessToken] = DateTime.UtcNow.AddSeconds(AccessTokenSeconds);
            GoogleStandInServer.SaveJson(_statePath, _grants);

            var body = new JsonObject
            {
                ["access_token"] = accessToken,
                ["expires_in"] = AccessTokenSeconds,
                ["scope"] = grant.Scope,
                ["token_type"] = "Bearer"
            };
            if (refreshToken != null)
                body["refresh_token"] = refreshToken;
            GoogleStandInServer.WriteJson(ctx.Response, 200, body);
        }
    }

    private void Revoke(HttpListenerContext ctx)
    {
        var token = ctx.Request.QueryString["token"]
            ?? HttpUtility.ParseQueryString(GoogleStandInServer.ReadBody(ctx.Request))["token"];
        lock (_gate)
        {
            var removed = _grants.RemoveAll(g => g.RefreshToken == token || (token != null && g.AccessTokens.ContainsKey(token)));
            if (removed == 0)
            {
                GoogleStandInServer.WriteJson(ctx.Response, 400, new JsonObject { ["error"] = "invalid_token", ["error_description"] = "Token expired or revoked" });
                return;
            }
            GoogleStandInServer.SaveJson(_statePath, _grants);
        }
        GoogleStandInServer.WriteJson(ctx.Response, 200, new JsonObject());
    }
}
