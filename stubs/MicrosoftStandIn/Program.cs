// Stand-in for Microsoft's outside services (NOT Microsoft code), both on http://127.0.0.1:<port>/:
// a plain Microsoft sign-in (MicrosoftSignInStandIn.cs) and a small working Microsoft Graph OneDrive replacement
// (GraphStandIn.cs). MicrosoftSignInStandIn.SignInAsync leaves the signed-in state the App's OneDrive sign-in leaves.
// By hand: dotnet run --project stubs/MicrosoftStandIn -- serve <port> <stateDir> [accessTokenSeconds]
//            (then type "revoke <email>" to revoke that user's sign-in)
//          dotnet run --project stubs/MicrosoftStandIn -- sign-in <port> <email> [dataFolder]   (links an account like the
//            App's "Link OneDrive": cloud_accounts.json + OneDriveTokens/<TokenFolderName>/msal.cache; needs serve running)
// In tests: using var ms = MicrosoftStandInServer.Start(0, stateDir);
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace ElbeVex.Stubs.MicrosoftStandIn;

public sealed class MicrosoftStandInServer : IDisposable
{
    private readonly HttpListener _listener = new();
    private readonly MicrosoftSignInStandIn _signIn;
    private readonly GraphStandIn _graph;

    private MicrosoftStandInServer(int port, string stateDir, int accessTokenSeconds)
    {
        BaseUrl = $"http://127.0.0.1:{port}";
        Directory.CreateDirectory(stateDir);
        _signIn = new MicrosoftSignInStandIn(Path.Combine(stateDir, "signin.json"), BaseUrl, accessTokenSeconds);
        _graph = new GraphStandIn(Path.Combine(stateDir, "graph"), BaseUrl, _signIn);
        _listener.Prefixes.Add(BaseUrl + "/");
        _listener.Start();
        _ = Task.Run(AcceptLoopAsync);
    }

    /// <summary>Value for ELBEVEX_MS_LOGIN_URL.</summary>
    public string BaseUrl { get; }

    /// <summary>Value for ELBEVEX_GRAPH_URL.</summary>
    public string GraphUrl => BaseUrl + "/v1.0";

    /// <summary>
    /// Starts the stand-in; port 0 picks a free port. Access tokens live accessTokenSeconds; MSAL treats a token
    /// with less than five minutes left as expired, so a short life makes every silent call refresh.
    /// </summary>
    public static MicrosoftStandInServer Start(int port, string stateDir, int accessTokenSeconds = 3600)
    {
        if (port == 0)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
        }
        return new MicrosoftStandInServer(port, stateDir, accessTokenSeconds);
    }

    /// <summary>Signs a user in the way the App's OneDrive link does; see MicrosoftSignInStandIn.SignInAsync.</summary>
    public Task<ElbeVex.Core.CloudAccount> SignInAsync(string dataFolder, string email) =>
        MicrosoftSignInStandIn.SignInAsync(BaseUrl, dataFolder, email);

    /// <summary>Revokes every grant of the user: refresh and access tokens stop working.</summary>
    public void Revoke(string email) => _signIn.Revoke(email);

    public static async Task Main(string[] args)
    {
        var command = args.Length > 0 ? args[0] : "serve";
        var port = args.Length > 1 ? int.Parse(args[1]) : 8086;
        if (command == "sign-in")
        {
            var dataFolder = args.Length > 3 ? args[3]
                : Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex");
            var account = await MicrosoftSignInStandIn.SignInAsync($"http://127.0.0.1:{port}", dataFolder, args[2]);
            Console.WriteLine($"Signed in {account.Email}: CloudAccountId={account.AccountId}, TokenFolderName={account.TokenFolderName}");
            return;
        }

        var stateDir = args.Length > 2 ? args[2] : Path.Combine(Path.GetTempPath(), "MicrosoftStandIn");
        using var server = Start(port, stateDir, args.Length > 3 ? int.Parse(args[3]) : 3600);
        Console.WriteLine($"Microsoft stand-in on {server.BaseUrl}, state in {Path.GetFullPath(stateDir)}");
        Console.WriteLine($"  ELBEVEX_MS_LOGIN_URL={server.BaseUrl}");
        Console.WriteLine($"  ELBEVEX_GRAPH_URL={server.GraphUrl}");
        Console.WriteLine("Type \"revoke <email>\" to revoke a sign-in; Ctrl+C stops.");
        var stop = new ManualResetEventSlim();
        Console.CancelKeyPress += (_, e) => { e.Cancel = true; stop.Set(); };
        _ = Task.Run(() =>
        {
            string? line;
            while ((line = Console.ReadLine()) != null)
            {
                var parts = line.Split(' ', StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length == 2 && parts[0] == "revoke")
                {
                    server.Revoke(parts[1]);
                    Console.WriteLine($"Revoked {parts[1]}.");
                }
            }
        });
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
            if (!_signIn.TryHandle(ctx, path) && !_graph.TryHandle(ctx, path))
                WriteError(ctx.Response, 404, "itemNotFound", $"No handler for {path}.");
        }
        catch (Exception ex)
        {
            try { WriteError(ctx.Response, 500, "generalException", ex.Message); } catch { }
        }
        finally
        {
            try { ctx.Response.Close(); } catch { }
        }
    }

    internal static void WriteJson(HttpListenerResponse response, int status, JsonNode body)
    {
        response.StatusCode = status;
        response.ContentType = "application/json; charset=utf-8";
        var bytes = Encoding.UTF8.GetBytes(body.ToJsonString());
        response.ContentLength64 = bytes.Length;
        response.OutputStream.Write(bytes);
    }

    /// <summary>Graph's error shape: {"error":{"code","message"}}.</summary>
    internal static void WriteError(HttpListenerResponse response, int status, string code, string message) =>
        WriteJson(response, status, new JsonObject { ["error"] = new JsonObject { ["code"] = code, ["message"] = message } });

    internal static string NewId(int length)
    {
        const string chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789";
        var bytes = System.Security.Cryptography.RandomNumberGenerator.GetBytes(length);
        return new string(bytes.Select(b => chars[b % chars.Length]).ToArray());
    }

    internal static string Base64Url(byte[] bytes) =>
        Convert.ToBase64String(bytes).TrimEnd('=').Replace('+', '-').Replace('/', '_');

    internal static void SaveJson<T>(string path, T value)
    {
        var temp = path + ".tmp";
        File.WriteAllText(temp, JsonSerializer.Serialize(value));
        File.Move(temp, path, overwrite: true);
    }

    public void Dispose()
    {
        try { _listener.Stop(); _listener.Close(); } catch { }
    }
}
