// Stand-in for Microsoft Graph's OneDrive endpoints (NOT Microsoft code). One drive per signed-in user; items are
// kept on disk (<stateDir>/graph/items/<id>.json, file bytes in content/<id>) under generated ids. Every /v1.0 call
// needs a bearer token the sign-in stand-in issued and has not revoked (else 401 InvalidAuthenticationToken).
// GET /v1.0/me/drive
// GET|DELETE /v1.0/drives/{d}/root | /items/{id} | /root:/{path}: | /items/{id}:/{path}:
// GET|POST   .../children  (pages of 200 with a $skiptoken nextLink; POST creates a folder, failing on a name in use)
// PUT  .../items/{id}:/{name}:/content              (small upload, replacing a file of that name)
// POST .../items/{id}:/{name}:/createUploadSession  -> uploadUrl; PUT /upload/{session} with Content-Range
using System.Net;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

namespace ElbeVex.Stubs.MicrosoftStandIn;

/// <summary>
/// Keeps each user's drive as items held in memory and mirrored to one JSON file each, with file
/// bytes under content and unfinished uploads under uploads. TryHandle checks the bearer token and
/// the drive's owner, and HandleDriveRequest then resolves the path and dispatches on operation and
/// method. Unlike OneDrive, a deleted item is removed for good rather than sent to the recycle bin.
/// Every file reports application/octet-stream, and items carry no eTag, cTag or webUrl.
/// </summary>
internal sealed class GraphStandIn
{
    public sealed class Item
    {
        public string Id { get; set; } = "";
        public string DriveId { get; set; } = "";
        public string? Owner { get; set; }
        public string? ParentId { get; set; }
        public string Name { get; set; } = "";
        public bool IsFolder { get; set; }
        public DateTime Created { get; set; }
        public DateTime Modified { get; set; }
        public long Size { get; set; }
    }

    private sealed class UploadSession
    {
        public string DriveId = "", ParentId = "", Name = "", TempPath = "";
        public long Received;
    }

    /// <summary>
    /// Pages here always hold up to 200 items and $top is ignored. The $skiptoken is a plain
    /// numeric offset, not an opaque token as in Graph.
    /// </summary>
    private const int PageSize = 200;
    private static readonly Regex DriveRoute = new(
        @"^/v1\.0/drives/(?<d>[^/]+)/(?:root|items/(?<id>[^/:]+))(?::/?(?<p>[^:]*):?)?(?<op>/children|/content|/createUploadSession)?$");
    private static readonly char[] InvalidNameChars = "\"*:<>?/\\|".ToCharArray();

    private readonly object _gate = new();
    private readonly string _itemsDir, _contentDir, _uploadsDir, _baseUrl;
    private readonly MicrosoftSignInStandIn _signIn;
    private readonly Dictionary<string, Item> _items = new();
    private readonly Dictionary<string, UploadSession> _sessions = new();

    public GraphStandIn(string root, string baseUrl, MicrosoftSignInStandIn signIn)
    {
        _itemsDir = Directory.CreateDirectory(Path.Combine(root, "items")).FullName;
        _contentDir = Directory.CreateDirectory(Path.Combine(root, "content")).FullName;
        _uploadsDir = Directory.CreateDirectory(Path.Combine(root, "uploads")).FullName;
        _baseUrl = baseUrl;
        _signIn = signIn;
        foreach (var file in Directory.GetFiles(_itemsDir, "*.json"))
        {
            var item = JsonSerializer.Deserialize<Item>(File.ReadAllText(file))!;
            _items[item.Id] = item;
        }
    }

    public bool TryHandle(HttpListenerContext ctx, string rawPath)
    {
        var path = Uri.UnescapeDataString(rawPath);
        if (path.StartsWith("/upload/", StringComparison.Ordinal))
        {
            lock (_gate) Upload(ctx, path.Substring("/upload/".Length));
            return true;
        }
        if (!path.StartsWith("/v1.0/", StringComparison.Ordinal))
            return false;

        var auth = ctx.Request.Headers["Authorization"] ?? "";
        var user = auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) ? _signIn.ValidateAccessToken(auth.Substring(7).Trim()) : null;
        if (user == null)
        {
            MicrosoftStandInServer.WriteError(ctx.Response, 401, "InvalidAuthenticationToken", "Access token is missing, expired or revoked.");
            return true;
        }

        lock (_gate)
        {
            if (path == "/v1.0/me/drive" && ctx.Request.HttpMethod == "GET")
            {
                var root = DriveRootOf(user);
                MicrosoftStandInServer.WriteJson(ctx.Response, 200, new JsonObject
                {
                    ["id"] = root.DriveId, ["driveType"] = "personal",
                    ["owner"] = new JsonObject { ["user"] = new JsonObject { ["displayName"] = user } }
                });
                return true;
            }

            var m = DriveRoute.Match(path);
            var driveRoot = m.Success ? _items.Values.FirstOrDefault(i => i.ParentId == null && i.DriveId == m.Groups["d"].Value) : null;
            if (driveRoot == null || !string.Equals(driveRoot.Owner, user, StringComparison.OrdinalIgnoreCase))
            {
                MicrosoftStandInServer.WriteError(ctx.Response, 404, "itemNotFound", "The resource could not be found.");
                return true;
            }
            HandleDriveRequest(ctx, driveRoot, m);
        }
        return true;
    }

    private void HandleDriveRequest(HttpListenerContext ctx, Item driveRoot, Match m)
    {
        var method = ctx.Request.HttpMethod;
        var op = m.Groups["op"].Value;
        Item? baseItem = m.Groups["id"].Success && m.Groups["id"].Value != "root"
            ? (_items.TryGetValue(m.Groups["id"].Value, out var found) && found.DriveId == driveRoot.DriveId ? found : null)
            : driveRoot;
        var segments = m.Groups["p"].Value.Split('/', StringSplitOptions.RemoveEmptyEntries);
        var newName = op is "/content" or "/createUploadSession" && segments.Length > 0 ? segments[^1] : null;
        var target = Walk(baseItem, newName != null ? segments[..^1] : segments);

        if (target == null || (newName != null && !target.IsFolder))
        {
            MicrosoftStandInServer.WriteError(ctx.Response, 404, "itemNotFound", "The resource could not be found.");
            return;
        }

        switch (op, method)
        {
            case ("", "GET"):
                MicrosoftStandInServer.WriteJson(ctx.Response, 200, ToJson(target));
                break;
            case ("", "DELETE"):
                if (target.ParentId == null)
                {
                    MicrosoftStandInServer.WriteError(ctx.Response, 403, "accessDenied", "The drive root cannot be deleted.");
                    return;
                }
                Delete(target);
                ctx.Response.StatusCode = 204;
                break;
            case ("/children", "GET"):
                ListChildren(ctx, target);
                break;
            case ("/children", "POST"):
                CreateFolder(ctx, target);
                break;
            // The @microsoft.graph.conflictBehavior query parameter that Graph accepts on this PUT
            // is ignored here, so an existing file of that name is always replaced.
            case ("/content", "PUT") when newName != null:
                if (!CheckNewName(ctx, target, newName, "replace", isFileUpload: true))
                    return;
                var replaced = ChildByName(target, newName) != null;
                var item = SaveFile(target, newName, ctx.Request.InputStream, null);
                MicrosoftStandInServer.WriteJson(ctx.Response, replaced ? 200 : 201, ToJson(item));
                break;
            case ("/createUploadSession", "POST") when newName != null:
                var body = JsonNode.Parse(ReadBody(ctx.Request) is { Length: > 0 } text ? text : "{}");
                var behavior = body?["item"]?["@microsoft.graph.conflictBehavior"]?.GetValue<string>() ?? "replace";
                if (!CheckNewName(ctx, target, newName, behavior, isFileUpload: true))
                    return;
                var sessionId = MicrosoftStandInServer.NewId(24);
                var session = new UploadSession
                {
                    DriveId = target.DriveId, ParentId = target.Id, Name = newName,
                    TempPath = Path.Combine(_uploadsDir, sessionId)
                };
                File.WriteAllBytes(session.TempPath, Array.Empty<byte>());
                // Sessions live only in memory, so a restart forgets them, and the
                // expirationDateTime sent back is never enforced.
                _sessions[sessionId] = session;
                MicrosoftStandInServer.WriteJson(ctx.Response, 200, new JsonObject
                {
                    ["uploadUrl"] = _baseUrl + "/upload/" + sessionId,
                    ["expirationDateTime"] = DateTime.UtcNow.AddDays(1).ToString("o"),
                    ["nextExpectedRanges"] = new JsonArray("0-")
                });
                break;
            default:
                MicrosoftStandInServer.WriteError(ctx.Response, 405, "invalidRequest", $"{method} is not supported here.");
                break;
        }
    }

    private void ListChildren(HttpListenerContext ctx, Item folder)
    {
        var skip = int.TryParse(ctx.Request.QueryString["$skiptoken"], out var s) ? s : 0;
        var children = _items.Values.Where(i => i.ParentId == folder.Id).OrderBy(i => i.Name, StringComparer.OrdinalIgnoreCase).ToList();
        var page = new JsonArray(children.Skip(skip).Take(PageSize).Select(i => (JsonNode)ToJson(i)).ToArray());
        var result = new JsonObject { ["value"] = page };
        if (skip + PageSize < children.Count)
        {
            var next = System.Web.HttpUtility.ParseQueryString(ctx.Request.Url!.Query);
            next["$skiptoken"] = (skip + PageSize).ToString();
            result["@odata.nextLink"] = _baseUrl + ctx.Request.Url.AbsolutePath + "?" + next;
        }
        MicrosoftStandInServer.WriteJson(ctx.Response, 200, result);
    }

    private void CreateFolder(HttpListenerContext ctx, Item parent)
    {
        var body = JsonNode.Parse(ReadBody(ctx.Request));
        var name = body?["name"]?.GetValue<string>() ?? "";
        if (body?["folder"] == null)
        {
            MicrosoftStandInServer.WriteError(ctx.Response, 400, "invalidRequest", "Only folders can be created without content.");
            return;
        }
        // Any @microsoft.graph.conflictBehavior in the body is ignored, so Graph's rename and
        // replace options are not available and a taken name always gives 409.
        if (!CheckNewName(ctx, parent, name, "fail", isFileUpload: false))
            return;

        var now = DateTime.UtcNow;
        var folder = new Item
        {
            Id = MicrosoftStandInServer.NewId(16), DriveId = parent.DriveId, ParentId = parent.Id,
            Name = name, IsFolder = true, Created = now, Modified = now
        };
        Save(folder);
        MicrosoftStandInServer.WriteJson(ctx.Response, 201, ToJson(folder));
    }

    private void Upload(HttpListenerContext ctx, string sessionId)
    {
        if (!_sessions.TryGetValue(sessionId, out var session))
        {
            MicrosoftStandInServer.WriteError(ctx.Response, 404, "itemNotFound", "The upload session does not exist or has expired.");
            return;
        }

        var range = Regex.Match(ctx.Request.Headers["Content-Range"] ?? "", @"^bytes (\d+)-(\d+)/(\d+)$");
        if (ctx.Request.HttpMethod != "PUT" || !range.Success || long.Parse(range.Groups[1].Value) != session.Received)
        {
            MicrosoftStandInServer.WriteError(ctx.Response, 416, "invalidRange", $"Expected a PUT with Content-Range starting at {session.Received}.");
            return;
        }
        var end = long.Parse(range.Groups[2].Value);
        var total = long.Parse(range.Groups[3].Value);
        using (var temp = new FileStream(session.TempPath, FileMode.Append))
            ctx.Request.InputStream.CopyTo(temp);
        session.Received = new FileInfo(session.TempPath).Length;
        if (session.Received != end + 1)
        {
            MicrosoftStandInServer.WriteError(ctx.Response, 400, "invalidRequest", "The slice length does not match Content-Range.");
            return;
        }

        if (session.Received < total)
        {
            MicrosoftStandInServer.WriteJson(ctx.Response, 202, new JsonObject
            {
                ["expirationDateTime"] = DateTime.UtcNow.AddDays(1).ToString("o"),
                ["nextExpectedRanges"] = new JsonArray($"{session.Received}-")
            });
            return;
        }

        _sessions.Remove(sessionId);
        if (!_items.TryGetValue(session.ParentId, out var parent))
        {
            MicrosoftStandInServer.WriteError(ctx.Response, 404, "itemNotFound", "The target folder no longer exists.");
            return;
        }
        var item = SaveFile(parent, session.Name, null, session.TempPath);
        // Graph may answer the final fragment with 200 when it replaced an existing file. Here the
        // answer is always 201.
        MicrosoftStandInServer.WriteJson(ctx.Response, 201, ToJson(item));
    }

    private bool CheckNewName(HttpListenerContext ctx, Item parent, string name, string behavior, bool isFileUpload)
    {
        if (string.IsNullOrWhiteSpace(name) || name.IndexOfAny(InvalidNameChars) >= 0)
        {
            MicrosoftStandInServer.WriteError(ctx.Response, 400, "invalidRequest", "The provided name is empty or contains invalid characters.");
            return false;
        }
        var existing = ChildByName(parent, name);
        if (existing != null && !(behavior == "replace" && !(isFileUpload && existing.IsFolder)))
        {
            MicrosoftStandInServer.WriteError(ctx.Response, 409, "nameAlreadyExists", $"An item named '{name}' already exists.");
            return false;
        }
        return true;
    }

    private Item SaveFile(Item parent, string name, Stream? body, string? tempPath)
    {
        var now = DateTime.UtcNow;
        var item = ChildByName(parent, name) ?? new Item
        {
            Id = MicrosoftStandInServer.NewId(16), DriveId = parent.DriveId, ParentId = parent.Id, Name = name, Created = now
        };
        var contentPath = Path.Combine(_contentDir, item.Id);
        if (tempPath != null)
            File.Move(tempPath, contentPath, overwrite: true);
        else
            using (var file = File.Create(contentPath))
                body!.CopyTo(file);
        item.Size = new FileInfo(contentPath).Length;
        item.Modified = now;
        Save(item);
        return item;
    }

    private Item DriveRootOf(string user)
    {
        var root = _items.Values.FirstOrDefault(i => i.ParentId == null && string.Equals(i.Owner, user, StringComparison.OrdinalIgnoreCase));
        if (root != null)
            return root;
        var now = DateTime.UtcNow;
        root = new Item
        {
            Id = MicrosoftStandInServer.NewId(16), DriveId = MicrosoftStandInServer.NewId(16).ToLowerInvariant(),
            Owner = user, Name = "root", IsFolder = true, Created = now, Modified = now
        };
        Save(root);
        return root;
    }

    private Item? Walk(Item? from, IEnumerable<string> names)
    {
        foreach (var name in names)
        {
            if (from == null || !from.IsFolder)
                return null;
            from = ChildByName(from, name);
        }
        return from;
    }

    private Item? ChildByName(Item parent, string name) =>
        _items.Values.FirstOrDefault(i => i.ParentId == parent.Id && string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase));

    private void Save(Item item)
    {
        _items[item.Id] = item;
        MicrosoftStandInServer.SaveJson(Path.Combine(_itemsDir, item.Id + ".json"), item);
    }

    private void Delete(Item item)
    {
        foreach (var child in _items.Values.Where(i => i.ParentId == item.Id).ToList())
            Delete(child);
        _items.Remove(item.Id);
        File.Delete(Path.Combine(_itemsDir, item.Id + ".json"));
        File.Delete(Path.Combine(_contentDir, item.Id));
    }

    private long SizeOf(Item item) =>
        item.IsFolder ? _items.Values.Where(i => i.ParentId == item.Id).Sum(SizeOf) : item.Size;

    private string PathOf(Item folder) =>
        folder.ParentId == null ? $"/drives/{folder.DriveId}/root:" : PathOf(_items[folder.ParentId]) + "/" + folder.Name;

    private JsonObject ToJson(Item item)
    {
        var json = new JsonObject
        {
            ["id"] = item.Id,
            ["name"] = item.Name,
            ["createdDateTime"] = item.Created.ToString("o"),
            ["lastModifiedDateTime"] = item.Modified.ToString("o"),
            ["size"] = SizeOf(item)
        };
        var reference = new JsonObject { ["driveId"] = item.DriveId, ["driveType"] = "personal" };
        if (item.ParentId != null)
        {
            reference["id"] = item.ParentId;
            reference["path"] = PathOf(_items[item.ParentId]);
        }
        else
        {
            json["root"] = new JsonObject();
        }
        json["parentReference"] = reference;
        if (item.IsFolder)
            json["folder"] = new JsonObject { ["childCount"] = _items.Values.Count(i => i.ParentId == item.Id) };
        else
            json["file"] = new JsonObject { ["mimeType"] = "application/octet-stream" };
        return json;
    }

    private static string ReadBody(HttpListenerRequest request)
    {
        using var reader = new StreamReader(request.InputStream);
        return reader.ReadToEnd();
    }
}
