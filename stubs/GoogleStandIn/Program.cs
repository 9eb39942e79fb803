// Stand-in for Google's outside services (NOT Google code): a plain OAuth sign-in (GoogleSignInStandIn.cs)
// and a small working Google Drive API v3 replacement (GoogleDriveStandIn.cs) on http://127.0.0.1:<port>/.
// By hand: dotnet run --project stubs/GoogleStandIn -- <port> <dataDir> [userEmail]
// In tests: using var google = GoogleStandInServer.Start(0, dataDir);
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace ElbeVex.Stubs.GoogleStandIn;

public sealed class GoogleStandInServer : IDisposable
{
    private readonly HttpListener _listener = new();
    private readonly GoogleSignInStandIn _signIn;
    private readonly GoogleDriveStandIn _drive;

    private GoogleStandInServer(int port, string dataDir, string userEmail)
    {
        BaseUrl = $"http://127.0.0.1:{port}/";
        Directory.CreateDirectory(dataDir);
        _signIn = new GoogleSignInStandIn(Path.Combine(dataDir, "oauth.json"), userEmail);
        _drive = new GoogleDriveStandIn(Path.Combine(dataDir, "drive"), _signIn);
        _listener.Prefixes.Add(BaseUrl);
        _listener.Start();
        _ = Task.Run(AcceptLoopAsync);
    }

    public string BaseUrl { get; }
    /// <summary>
    /// All four endpoints share this one host and keep only Google's paths, whereas Google serves
    /// sign-in, the token and revoke endpoints, and the Drive API from separate https hosts.
    /// </summary>
    public string AuthUrl => BaseUrl + "o/oauth2/v2/auth";
    public string TokenUrl => BaseUrl + "token";
    public string RevokeUrl => BaseUrl + "revoke";
    public string DriveUrl => BaseUrl + "drive/v3/";

    /// <summary>Starts the stand-in; port 0 picks a free port.</summary>
    public static GoogleStandInServer Start(int port, string dataDir, string userEmail = "user@example.com")
    {
        if (port == 0)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
        }
        return new GoogleStandInServer(port, dataDir, userEmail);
    }

    public static void Main(string[] args)
    {
        var port = args.Length > 0 ? int.Parse(args[0]) : 8085;
        var dataDir = args.Length > 1 ? args[1] : Path.Combine(Path.GetTempPath(), "GoogleStandIn");
        using var server = Start(port, dataDir, args.Length > 2 ? args[2] : "user@example.com");
        Console.WriteLine($"Google stand-in on {server.BaseUrl}, data in {Path.GetFullPath(dataDir)}");
        Console.WriteLine($"  ELBEVEX_GOOGLE_AUTH_URL={server.AuthUrl}");
        Console.WriteLine($"  ELBEVEX_GOOGLE_TOKEN_URL={server.TokenUrl}");
        Console.WriteLine($"  ELBEVEX_GOOGLE_REVOKE_URL={server.RevokeUrl}");
        Console.WriteLine($"  ELBEVEX_GOOGLE_DRIVE_URL={server.DriveUrl}");
        Console.WriteLine("Press Ctrl+C to stop.");
        var stop = new ManualResetEventSlim();
        Console.CancelKeyPress += (_, e) => { e.Cancel = true; stop.Set(); };
        stop.Wait();
    }

    private async Task AcceptLoopAsync()
    {
        while (_listener.IsListening)
        {
            HttpListenerContext ctx;
            try { ctx = await _listener.GetContextAsync(); }
            catch { return; }
            _ = Task.Run(() => Handle(ctx));
        }
    }

    private void Handle(HttpListenerContext ctx)
    {
        try
        {
            var path = ctx.Request.Url!.AbsolutePath;
            if (!_signIn.TryHandle(ctx, path) && !_drive.TryHandle(ctx, path))
                WriteError(ctx.Response, 404, "notFound", $"No handler for {path}.");
        }
        catch (Exception ex)
        {
            try { WriteError(ctx.Response, 500, "backendError", ex.Message); } catch { }
        }
        finally
        {
            try { ctx.Response.Close(); } catch { }
        }
    }

    internal static void WriteJson(HttpListenerResponse response, int status, JsonNode body)
    {
        response.StatusCode = status;
        response.ContentType = "application/json; charset=UTF-8";
        var bytes = Encoding.UTF8.GetBytes(body.ToJsonString());
        response.ContentLength64 = bytes.Length;
        response.OutputStream.Write(bytes);
    }

    internal static void WriteError(HttpListenerResponse response, int status, string reason, string message) =>
        WriteJson(response, status, new JsonObject
        {
            ["error"] = new JsonObject
            {
                ["code"] = status,
                ["message"] = message,
                ["errors"] = new JsonArray(new JsonObject { ["domain"] = "global", ["reason"] = reason, ["message"] = message })
            }
        });

    internal static string ReadBody(HttpListenerRequest request)
    {
        using var reader = new StreamReader(RequestStream(request), Encoding.UTF8);
        return reader.ReadToEnd();
    }

    /// <summary>The request body; Google.Apis clients gzip their request bodies.</summary>
    internal static Stream RequestStream(HttpListenerRequest request) =>
        string.Equals(request.Headers["Content-Encoding"], "gzip", StringComparison.OrdinalIgnoreCase)
            ? new System.IO.Compression.GZipStream(request.InputStream, System.IO.Compression.CompressionMode.Decompress)
            : request.InputStream;

    internal static string NewId(int length)
    {
        const string chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-_";
        var bytes = System.Security.Cryptography.RandomNumberGenerator.GetBytes(length);
        return new string(bytes.Select(b => chars[b % chars.Length]).ToArray());
    }

    internal static void SaveJson<T>(string path, T value) =>
        File.WriteAllText(path, JsonSerializer.Serialize(value));

    public void Dispose()
    {
        try { _listener.Stop(); _listener.Close(); } catch { }
    }
}
