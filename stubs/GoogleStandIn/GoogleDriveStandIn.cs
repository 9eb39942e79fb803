// Stand-in for the Google Drive API v3 (NOT Google code): a small working replacement over HTTP.
// One Drive per signed-in user: folders and files live on disk under <dataDir>/drive (<id>.json metadata with the
// owner's email, <id>.bin content) with generated ids. Serves what the ElbeVex Service sends through Google.Apis.Drive.v3:
// about?fields=user, files.list (q with 'id' in parents / name = / mimeType = / trashed = joined by "and",
// pageSize/pageToken, oldest first), files.create (metadata, and the resumable upload under /upload/drive/v3/files),
// files.get (metadata) and files.delete. Every call needs a Bearer access token the sign-in stand-in issued and has not
// revoked; it says whose Drive the call sees.
using System.Globalization;
using System.Net;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace ElbeVex.Stubs.GoogleStandIn;

internal sealed class GoogleDriveStandIn
{
    private const string FolderMimeType = "application/vnd.google-apps.folder";

    public sealed class Item
    {
        public string Id { get; set; } = "";
        public string Owner { get; set; } = "";
        public string Name { get; set; } = "";
        public string MimeType { get; set; } = "";
        public List<string> Parents { get; set; } = new();
        public DateTime CreatedTime { get; set; }
        public long? Size { get; set; }
    }

    private sealed class UploadSession
    {
        public JsonObject Metadata { get; init; } = new();
        public string TempPath { get; init; } = "";
        public long Received { get; set; }
    }

    private readonly object _gate = new();
    private readonly string _dir;
    private readonly GoogleSignInStandIn _signIn;
    private readonly Dictionary<string, Item> _items = new();
    private readonly Dictionary<string, UploadSession> _uploads = new();

    public GoogleDriveStandIn(string dir, GoogleSignInStandIn signIn)
    {
        _dir = dir;
        _signIn = signIn;
        Directory.CreateDirectory(Path.Combine(dir, "uploads"));
        foreach (var file in Directory.GetFiles(dir, "*.json"))
        {
            var item = JsonSerializer.Deserialize<Item>(File.ReadAllText(file));
            if (item != null) _items[item.Id] = item;
        }
    }

    public bool TryHandle(HttpListenerContext ctx, string path)
    {
        var isApi = path.StartsWith("/drive/v3/", StringComparison.Ordinal);
        var isUpload = path == "/upload/drive/v3/files";
        if (!isApi && !isUpload) return false;

        var auth = ctx.Request.Headers["Authorization"] ?? "";
        var email = auth.StartsWith("Bearer ", StringComparison.Ordinal) ? _signIn.ResolveAccessToken(auth.Substring(7)) : null;
        if (email == null)
        {
            GoogleStandInServer.WriteError(ctx.Response, 401, "authError", "Request had invalid authentication credentials.");
            return true;
        }

        var method = ctx.Request.HttpMethod;
        var sub = isApi ? path.Substring("/drive/v3/".Length) : "";
        lock (_gate)
        {
            if (isUpload && method == "POST") StartUpload(ctx);
            else if (isUpload && method == "PUT") ContinueUpload(ctx, email);
            else if (sub == "about" && method == "GET")
                GoogleStandInServer.WriteJson(ctx.Response, 200, new JsonObject
                {
                    ["kind"] = "drive#about",
                    ["user"] = new JsonObject { ["kind"] = "drive#user", ["emailAddress"] = email, ["displayName"] = email.Split('@')[0] }
                });
            else if (sub == "files" && method == "GET") List(ctx, email);
            else if (sub == "files" && method == "POST")
                Create(ctx, email, JsonNode.Parse(GoogleStandInServer.ReadBody(ctx.Request)) as JsonObject ?? new JsonObject(), null);
            else if (sub.StartsWith("files/", StringComparison.Ordinal) && !sub.Substring(6).Contains('/') && method is "GET" or "DELETE")
                GetOrDelete(ctx, email, Uri.UnescapeDataString(sub.Substring(6)), method == "DELETE");
            else
                GoogleStandInServer.WriteError(ctx.Response, 404, "notFound", $"{method} {path} is not served by this stand-in.");
        }
        return true;
    }

    private void List(HttpListenerContext ctx, string email)
    {
        var q = ctx.Request.QueryString;
        Func<Item, bool> filter;
        try { filter = ParseQuery(q["q"], email); }
        catch (FormatException ex)
        {
            GoogleStandInServer.WriteError(ctx.Response, 400, "invalid", "Invalid Value: q. " + ex.Message);
            return;
        }

        var pageSize = int.TryParse(q["pageSize"], out var size) && size > 0 ? Math.Min(size, 1000) : 100;
        var offset = int.TryParse(q["pageToken"], out var token) ? token : 0;
        // Items here live only in the drive space, so a list limited to appDataFolder comes back
        // empty. Drive would return that space's files.
        var matches = q["spaces"] is { } spaces && !spaces.Split(',').Contains("drive")
            ? new List<Item>()
            : _items.Values.Where(i => i.Owner == email && i.Parents.Count > 0).Where(filter).OrderBy(i => i.CreatedTime).ThenBy(i => i.Id, StringComparer.Ordinal).ToList();

        var body = new JsonObject
        {
            ["kind"] = "drive#fileList",
            ["files"] = new JsonArray(matches.Skip(offset).Take(pageSize).Select(i => (JsonNode)ToJson(i)).ToArray())
        };
        if (offset + pageSize < matches.Count)
            body["nextPageToken"] = (offset + pageSize).ToString(CultureInfo.InvariantCulture);
        GoogleStandInServer.WriteJson(ctx.Response, 200, body);
    }

    private void Create(HttpListenerContext ctx, string email, JsonObject metadata, string? contentPath)
    {
        var parents = metadata["parents"] is JsonArray array
            ? array.Select(p => ResolveId(p!.GetValue<string>(), email)).ToList()
            : new List<string> { RootOf(email) };
        var missing = parents.FirstOrDefault(p => !_items.TryGetValue(p, out var parent) || parent.Owner != email || parent.MimeType != FolderMimeType);
        if (missing != null)
        {
            GoogleStandInServer.WriteError(ctx.Response, 404, "notFound", $"File not found: {missing}.");
            return;
        }

        var item = new Item
        {
            Id = GoogleStandInServer.NewId(33),
            Owner = email,
            Name = (string?)metadata["name"] ?? "Untitled",
            MimeType = (string?)metadata["mimeType"] ?? "application/octet-stream",
            Parents = parents,
            CreatedTime = DateTime.UtcNow
        };
        if (contentPath != null)
        {
            File.Move(contentPath, ContentPath(item.Id));
            item.Size = new FileInfo(ContentPath(item.Id)).Length;
        }
        GoogleStandInServer.WriteJson(ctx.Response, 200, ToJson(Save(item)));
    }

    private void StartUpload(HttpListenerContext ctx)
    {
        // Only resumable uploads are accepted. Drive also accepts uploadType=media and multipart,
        // which get a 400 error here.
        if (ctx.Request.QueryString["uploadType"] != "resumable")
        {
            GoogleStandInServer.WriteError(ctx.Response, 400, "badRequest", "Only uploadType=resumable is served by this stand-in.");
            return;
        }

        var body = GoogleStandInServer.ReadBody(ctx.Request);
        var metadata = string.IsNullOrWhiteSpace(body) ? new JsonObject() : JsonNode.Parse(body) as JsonObject ?? new JsonObject();
        if (metadata["mimeType"] == null && ctx.Request.Headers["X-Upload-Content-Type"] is { } contentType)
            metadata["mimeType"] = contentType;

        var uploadId = GoogleStandInServer.NewId(40);
        var tempPath = Path.Combine(_dir, "uploads", uploadId);
        File.WriteAllBytes(tempPath, Array.Empty<byte>());
        _uploads[uploadId] = new UploadSession { Metadata = metadata, TempPath = tempPath };

        var url = ctx.Request.Url!;
        ctx.Response.Headers["Location"] = $"{url.Scheme}://{url.Authority}/upload/drive/v3/files?uploadType=resumable&upload_id={uploadId}";
        ctx.Response.StatusCode = 200;
        ctx.Response.ContentLength64 = 0;
    }

    private void ContinueUpload(HttpListenerContext ctx, string email)
    {
        var uploadId = ctx.Request.QueryString["upload_id"] ?? "";
        if (!_uploads.TryGetValue(uploadId, out var session))
        {
            GoogleStandInServer.WriteError(ctx.Response, 404, "notFound", "Upload session not found.");
            return;
        }

        // Content-Range: "bytes first-last/total", "bytes first-last/*" or "bytes */total" (status query / empty file)
        var range = (ctx.Request.Headers["Content-Range"] ?? "").Replace("bytes ", "").Trim();
        var slash = range.IndexOf('/');
        long? total = slash > 0 && long.TryParse(range.Substring(slash + 1), out var t) ? t : null;
        var span = slash > 0 ? range.Substring(0, slash) : range;

        if (span != "*")
        {
            var first = long.Parse(span.Split('-')[0], CultureInfo.InvariantCulture);
            if (first != session.Received)
            {
                WriteResumeIncomplete(ctx, session);
                return;
            }
            using var output = new FileStream(session.TempPath, FileMode.Append, FileAccess.Write);
            GoogleStandInServer.RequestStream(ctx.Request).CopyTo(output);
            session.Received = output.Length;
        }

        if (total == session.Received)
        {
            _uploads.Remove(uploadId);
            Create(ctx, email, session.Metadata, session.TempPath);
            return;
        }
        WriteResumeIncomplete(ctx, session);
    }

    private static void WriteResumeIncomplete(HttpListenerContext ctx, UploadSession session)
    {
        ctx.Response.StatusCode = 308;
        if (session.Received > 0)
            ctx.Response.Headers["Range"] = $"bytes=0-{session.Received - 1}";
        ctx.Response.ContentLength64 = 0;
    }

    private void GetOrDelete(HttpListenerContext ctx, string email, string id, bool delete)
    {
        id = ResolveId(id, email);
        if (!_items.TryGetValue(id, out var item) || item.Owner != email)
        {
            GoogleStandInServer.WriteError(ctx.Response, 404, "notFound", $"File not found: {id}.");
            return;
        }

        if (delete)
        {
            DeleteTree(item);
            ctx.Response.StatusCode = 204;
            return;
        }
        GoogleStandInServer.WriteJson(ctx.Response, 200, ToJson(item));
    }

    private void DeleteTree(Item item)
    {
        foreach (var child in _items.Values.Where(i => i.Parents.Contains(item.Id)).ToList())
            DeleteTree(child);
        _items.Remove(item.Id);
        File.Delete(MetaPath(item.Id));
        File.Delete(ContentPath(item.Id));
    }

    /// <summary>Parses the q terms ElbeVex sends: 'id' in parents, name/mimeType = 'text', trashed = true|false, joined by "and".</summary>
    private Func<Item, bool> ParseQuery(string? query, string email)
    {
        // Only "and" is understood. Drive's or, not, contains, comparison operators and other
        // fields give a 400 error here instead of being evaluated.
        var terms = new List<Func<Item, bool>>();
        var pos = 0;
        var text = query ?? "";

        while (true)
        {
            SkipSpaces(text, ref pos);
            if (pos >= text.Length) break;
            if (terms.Count > 0)
            {
                if (!text.Substring(pos).StartsWith("and ", StringComparison.OrdinalIgnoreCase))
                    throw new FormatException($"Expected 'and' at {pos}.");
                pos += 4;
                SkipSpaces(text, ref pos);
            }

            if (text[pos] == '\'')
            {
                var parentId = ResolveId(ReadLiteral(text, ref pos), email);
                SkipSpaces(text, ref pos);
                if (!text.Substring(pos).StartsWith("in parents", StringComparison.Ordinal))
                    throw new FormatException($"Expected 'in parents' at {pos}.");
                pos += "in parents".Length;
                terms.Add(i => i.Parents.Contains(parentId));
                continue;
            }

            var field = ReadWord(text, ref pos);
            SkipSpaces(text, ref pos);
            if (pos >= text.Length || text[pos] != '=') throw new FormatException($"Unknown operator at {pos}.");
            pos++;
            SkipSpaces(text, ref pos);

            if (field == "trashed")
            {
                var value = ReadWord(text, ref pos);
                if (value is not ("true" or "false")) throw new FormatException("trashed takes = true|false.");
                // Nothing is ever trashed in this stub: trashed = false matches every item and
                // trashed = true matches none. Drive keeps trashed files until they are deleted or
                // the trash is emptied.
                terms.Add(_ => value == "false");
                continue;
            }

            if (field is not ("name" or "mimeType")) throw new FormatException($"Unsupported field '{field}'.");
            var literal = ReadLiteral(text, ref pos);
            terms.Add(field == "name" ? i => i.Name == literal : i => i.MimeType == literal);
        }
        return item => terms.All(term => term(item));
    }

    private static void SkipSpaces(string text, ref int pos)
    {
        while (pos < text.Length && char.IsWhiteSpace(text[pos])) pos++;
    }

    private static string ReadWord(string text, ref int pos)
    {
        var start = pos;
        while (pos < text.Length && char.IsLetter(text[pos])) pos++;
        if (pos == start) throw new FormatException($"Expected a word at {pos}.");
        return text.Substring(start, pos - start);
    }

    private static string ReadLiteral(string text, ref int pos)
    {
        if (pos >= text.Length || text[pos] != '\'') throw new FormatException($"Expected a quoted value at {pos}.");
        var sb = new System.Text.StringBuilder();
        for (pos++; pos < text.Length; pos++)
        {
            if (text[pos] == '\\' && pos + 1 < text.Length) sb.Append(text[++pos]);
            else if (text[pos] == '\'') { pos++; return sb.ToString(); }
            else sb.Append(text[pos]);
        }
        throw new FormatException("Unterminated quoted value.");
    }

    private string ResolveId(string id, string email) => id == "root" ? RootOf(email) : id;

    /// <summary>The id of the user's "My Drive", made on the user's first call.</summary>
    private string RootOf(string email) =>
        _items.Values.FirstOrDefault(i => i.Owner == email && i.Parents.Count == 0)?.Id
        ?? Save(new Item { Id = GoogleStandInServer.NewId(19), Owner = email, Name = "My Drive", MimeType = FolderMimeType, CreatedTime = DateTime.UtcNow }).Id;

    private string MetaPath(string id) => Path.Combine(_dir, id + ".json");

    private string ContentPath(string id) => Path.Combine(_dir, id + ".bin");

    private Item Save(Item item)
    {
        _items[item.Id] = item;
        GoogleStandInServer.SaveJson(MetaPath(item.Id), item);
        return item;
    }

    private static JsonObject ToJson(Item item)
    {
        // Every field is returned whatever the fields parameter asks for. Drive v3 returns only
        // the requested fields.
        var json = new JsonObject
        {
            ["kind"] = "drive#file",
            ["id"] = item.Id,
            ["name"] = item.Name,
            ["mimeType"] = item.MimeType,
            ["parents"] = new JsonArray(item.Parents.Select(p => (JsonNode)p!).ToArray()),
            ["createdTime"] = item.CreatedTime.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture),
            ["trashed"] = false
        };
        if (item.Size != null) json["size"] = item.Size.Value.ToString(CultureInfo.InvariantCulture);
        return json;
    }
}
