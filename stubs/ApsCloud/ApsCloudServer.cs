// Stand-in for the cloud sign-in and data-management service (APS) that GarbeRen.Revit's
// AutoDesk_Platform_Services client calls: an HttpListener on 127.0.0.1 answering the sign-in,
// user-profile, hubs/projects, folders/items/versions and signed-storage routes from CloudStore.
// The sign-in page consents at once for its one user; tokens expire after the lifetime given.
using System;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Web;
using Newtonsoft.Json.Linq;

namespace ApsCloud;

public sealed class ApsCloudServer : IDisposable
{
    private readonly HttpListener _listener = new HttpListener();
    private readonly CloudStore _store = new CloudStore();
    private readonly int _tokenLifetimeSeconds;
    private Thread _thread;

    public string BaseUrl { get; }

    public ApsCloudServer(int port, int tokenLifetimeSeconds = 3600)
    {
        BaseUrl = $"http://127.0.0.1:{port}";
        _tokenLifetimeSeconds = tokenLifetimeSeconds;
        _listener.Prefixes.Add(BaseUrl + "/");
    }

    public void Start()
    {
        _listener.Start();
        _thread = new Thread(Serve) { IsBackground = true };
        _thread.Start();
    }

    public void Dispose() => _listener.Close();

    /// <summary>
    /// One request at a time, so the store needs no locks.
    /// </summary>
    private void Serve()
    {
        while (true)
        {
            HttpListenerContext context;
            try
            {
                context = _listener.GetContext();
            }
            catch (Exception)
            {
                return;
            }

            try
            {
                Handle(new Exchange(context));
            }
            catch (Exception ex)
            {
                try { Error(new Exchange(context), 500, ex.Message); } catch (Exception) { }
            }
            finally
            {
                context.Response.Close();
            }
        }
    }

    private void Handle(Exchange x)
    {
        string method = x.Request.HttpMethod;

        if (x.Is("GET", "authentication/v2/authorize")) { Authorize(x); return; }
        if (x.Is("POST", "authentication/v2/token")) { Token(x); return; }
        if (x.Is("PUT", "signed/upload/*")) { PutSignedUpload(x); return; }
        if (x.Is("GET", "signed/download/*")) { GetSignedDownload(x); return; }

        if (!IsAuthorized(x))
        {
            Error(x, 401, "The token is missing, unknown or expired.");
            return;
        }

        if (x.Is("GET", "userprofile/v1/users/@me")) Json(x, 200, _store.User);
        else if (x.Is("GET", "project/v1/hubs")) Json(x, 200, List(_store.Hubs.Select(HubJson)));
        else if (x.Is("GET", "project/v1/hubs/*")) WithHub(x, hub => Json(x, 200, Single(HubJson(hub))));
        else if (x.Is("GET", "project/v1/hubs/*/projects")) WithHub(x, hub => Json(x, 200, List(_store.Projects.Where(p => p.HubId == hub.Id).Select(ProjectJson))));
        else if (x.Is("GET", "project/v1/hubs/*/projects/*")) WithHubProject(x, project => Json(x, 200, Single(ProjectJson(project))));
        else if (x.Is("GET", "project/v1/hubs/*/projects/*/topFolders")) WithHubProject(x, project => Json(x, 200, List(project.TopFolderIds.Select(id => FolderJson(_store.Folders.First(f => f.Id == id))))));
        else if (x.Is("POST", "data/v1/projects/*/folders")) WithProject(x, project => CreateFolder(x, project));
        else if (x.Is("GET", "data/v1/projects/*/folders/*")) WithFolder(x, folder => Json(x, 200, Single(FolderJson(folder))));
        else if (x.Is("GET", "data/v1/projects/*/folders/*/contents")) WithFolder(x, folder => FolderContents(x, folder));
        else if (x.Is("POST", "data/v1/projects/*/storage")) WithProject(x, project => CreateStorage(x, project));
        else if (x.Is("POST", "data/v1/projects/*/items")) WithProject(x, project => CreateItem(x, project));
        else if (x.Is("GET", "data/v1/projects/*/items/*/versions")) WithItem(x, item => Json(x, 200, List(item.Versions.OrderByDescending(v => v.Number).Select(VersionJson))));
        else if (x.Is("POST", "data/v1/projects/*/versions")) WithProject(x, project => CreateVersion(x, project));
        else if (x.Is("GET", "oss/v2/buckets/*/objects/*/signeds3upload")) WithObject(x, obj => SignUpload(x, obj));
        else if (x.Is("POST", "oss/v2/buckets/*/objects/*/signeds3upload")) WithObject(x, obj => CompleteUpload(x, obj));
        else if (x.Is("GET", "oss/v2/buckets/*/objects/*/signeds3download")) WithObject(x, obj => SignDownload(x, obj));
        else Error(x, 404, $"No route {method} {x.Request.RawUrl}");
    }

    #region Sign-in

    /// <summary>
    /// The sign-in page: the stand-in's one user consents at once, and the browser is sent back to
    /// the app's redirect address with a single-use code.
    /// </summary>
    private void Authorize(Exchange x)
    {
        NameValueCollection q = x.Query;
        // An S256 code challenge is required from every client here, whereas APS also lets a
        // confidential client sign in without one and prove itself with its client secret at the
        // token step.
        if (q["response_type"] != "code" || string.IsNullOrEmpty(q["client_id"]) || string.IsNullOrEmpty(q["redirect_uri"]) ||
            string.IsNullOrEmpty(q["code_challenge"]) || q["code_challenge_method"] != "S256")
        {
            Error(x, 400, "response_type=code, client_id, redirect_uri and an S256 code_challenge are required.");
            return;
        }

        string code = Guid.NewGuid().ToString("N");
        _store.Codes[code] = new AuthorizationCode { ClientId = q["client_id"], RedirectUri = q["redirect_uri"], CodeChallenge = q["code_challenge"] };

        string location = q["redirect_uri"] + (q["redirect_uri"].Contains("?") ? "&" : "?") + "code=" + code;
        if (!string.IsNullOrEmpty(q["state"]))
            location += "&state=" + Uri.EscapeDataString(q["state"]);

        x.Response.StatusCode = 302;
        x.Response.RedirectLocation = location;
    }

    private void Token(Exchange x)
    {
        // The client is known only by the form's client_id; a client_secret or a Basic
        // authorization header, which APS accepts from confidential clients, is never read, so a
        // request that names its client only in the header leaves clientId null and fails as
        // invalid_grant.
        NameValueCollection form = HttpUtility.ParseQueryString(x.Body());
        string clientId = form["client_id"];

        switch (form["grant_type"])
        {
            case "authorization_code":
                string code = form["code"] ?? "";
                bool known = _store.Codes.TryGetValue(code, out var granted);
                _store.Codes.Remove(code);
                if (!known || granted.ClientId != clientId || granted.RedirectUri != form["redirect_uri"] ||
                    Challenge(form["code_verifier"] ?? "") != granted.CodeChallenge)
                {
                    Json(x, 400, new JObject { ["error"] = "invalid_grant" });
                    return;
                }
                break;

            case "refresh_token":
                string refresh = form["refresh_token"] ?? "";
                if (!_store.RefreshTokens.TryGetValue(refresh, out string owner) || owner != clientId)
                {
                    Json(x, 400, new JObject { ["error"] = "invalid_grant" });
                    return;
                }
                _store.RefreshTokens.Remove(refresh);
                break;

            default:
                Json(x, 400, new JObject { ["error"] = "unsupported_grant_type" });
                return;
        }

        // Tokens are random 32-hex-digit strings rather than the signed JWTs that APS issues, so a
        // client cannot read claims such as expiry or scope out of them.
        string accessToken = Guid.NewGuid().ToString("N");
        string refreshToken = Guid.NewGuid().ToString("N");
        _store.AccessTokens[accessToken] = DateTime.UtcNow.AddSeconds(_tokenLifetimeSeconds);
        _store.RefreshTokens[refreshToken] = clientId;

        Json(x, 200, new JObject
        {
            ["access_token"] = accessToken,
            ["token_type"] = "Bearer",
            ["expires_in"] = _tokenLifetimeSeconds,
            ["refresh_token"] = refreshToken
        });
    }

    private static string Challenge(string verifier)
    {
        using (var sha = SHA256.Create())
            return Convert.ToBase64String(sha.ComputeHash(Encoding.ASCII.GetBytes(verifier))).TrimEnd('=').Replace('+', '-').Replace('/', '_');
    }

    private bool IsAuthorized(Exchange x)
    {
        string header = x.Request.Headers["Authorization"] ?? "";
        if (!header.StartsWith("Bearer "))
            return false;

        // Only presence and expiry are checked and no scope is tied to a token, whereas APS grants
        // scopes at sign-in and refuses calls the token's scopes do not cover.
        return _store.AccessTokens.TryGetValue(header.Substring(7), out DateTime expires) && DateTime.UtcNow < expires;
    }

    #endregion

    #region Folders, items and versions

    private void CreateFolder(Exchange x, CloudProject project)
    {
        JObject body = x.JsonBody();
        string name = (string)body.SelectToken("data.attributes.name");
        string parentId = (string)body.SelectToken("data.relationships.parent.data.id");
        if (string.IsNullOrEmpty(name))
        {
            Error(x, 400, "A folder needs a name.");
            return;
        }

        var parent = _store.Folders.FirstOrDefault(f => f.Id == parentId && f.ProjectId == project.Id);
        if (parent == null)
        {
            Error(x, 404, $"No parent folder {parentId}.");
            return;
        }

        if (_store.Folders.Any(f => f.ParentId == parent.Id && f.Name == name))
        {
            Error(x, 409, $"A folder named {name} already exists.");
            return;
        }

        Json(x, 201, Single(FolderJson(_store.NewFolder(project.Id, parent.Id, name))));
    }

    private void FolderContents(Exchange x, CloudFolder folder)
    {
        string type = x.Query["filter[type]"];
        var items = _store.Items.Where(i => i.FolderId == folder.Id).ToList();

        var data = new JArray();
        // Every matching entry comes back in one answer: page[number] and page[limit] are ignored
        // and no links.next is written, whereas APS pages folder contents.
        if (type == null || type == "folders")
            foreach (var sub in _store.Folders.Where(f => f.ParentId == folder.Id))
                data.Add(FolderJson(sub));
        if (type == null || type == "items")
            foreach (var item in items)
                data.Add(ItemJson(item));

        Json(x, 200, new JObject
        {
            ["jsonapi"] = new JObject { ["version"] = "1.0" },
            ["data"] = data,
            ["included"] = type == "folders" ? new JArray() : new JArray(items.Select(i => VersionJson(Tip(i))))
        });
    }

    /// <summary>
    /// A file's first version: the item is made in its folder with the uploaded object as content.
    /// </summary>
    private void CreateItem(Exchange x, CloudProject project)
    {
        JObject body = x.JsonBody();
        string name = (string)body.SelectToken("data.attributes.displayName");
        string folderId = (string)body.SelectToken("data.relationships.parent.data.id");
        JToken version = body["included"]?.FirstOrDefault();

        var folder = _store.Folders.FirstOrDefault(f => f.Id == folderId && f.ProjectId == project.Id);
        if (folder == null)
        {
            Error(x, 404, $"No folder {folderId}.");
            return;
        }

        if (string.IsNullOrEmpty(name) || version == null || !HasContent((string)version.SelectToken("relationships.storage.data.id")))
        {
            Error(x, 400, "An item needs a display name and a first version whose storage object holds an upload.");
            return;
        }

        if (_store.Items.Any(i => i.FolderId == folder.Id && Tip(i).Name == name))
        {
            Error(x, 409, $"An item named {name} already exists.");
            return;
        }

        var item = new CloudItem
        {
            Id = CloudStore.NewId("dm.lineage"),
            ProjectId = project.Id,
            FolderId = folder.Id,
            ExtensionType = (string)body.SelectToken("data.attributes.extension.type")
        };
        var first = AddVersion(item, name, (string)version.SelectToken("attributes.extension.type"), (string)version.SelectToken("relationships.storage.data.id"));
        _store.Items.Add(item);

        Json(x, 201, new JObject { ["data"] = ItemJson(item), ["included"] = new JArray(VersionJson(first)) });
    }

    /// <summary>
    /// A new version of an item; a version of a "Deleted" type deletes the item.
    /// </summary>
    private void CreateVersion(Exchange x, CloudProject project)
    {
        JObject body = x.JsonBody();
        string itemId = (string)body.SelectToken("data.relationships.item.data.id");
        string extensionType = (string)body.SelectToken("data.attributes.extension.type") ?? "";
        string storageId = (string)body.SelectToken("data.relationships.storage.data.id");

        var item = _store.Items.FirstOrDefault(i => i.Id == itemId && i.ProjectId == project.Id);
        if (item == null)
        {
            Error(x, 404, $"No item {itemId}.");
            return;
        }

        // The item leaves the store at once, so later lookups of it answer 404; in APS a deleted
        // item remains, with the Deleted version as its tip, and can still be listed as hidden.
        if (extensionType.EndsWith(":Deleted"))
        {
            _store.Items.Remove(item);
            Json(x, 201, Single(VersionJson(AddVersion(item, Tip(item).Name, extensionType, null))));
            return;
        }

        if (!HasContent(storageId))
        {
            Error(x, 400, "A version needs a storage object that holds an upload.");
            return;
        }

        string name = (string)body.SelectToken("data.attributes.name") ?? Tip(item).Name;
        Json(x, 201, Single(VersionJson(AddVersion(item, name, extensionType, storageId))));
    }

    private static CloudVersion AddVersion(CloudItem item, string name, string extensionType, string storageId)
    {
        int number = item.Versions.Count + 1;
        var version = new CloudVersion
        {
            Id = item.Id.Replace("dm.lineage", "fs.file") + "?version=" + number,
            ItemId = item.Id,
            Number = number,
            Name = name,
            ExtensionType = extensionType,
            StorageId = storageId
        };
        item.Versions.Add(version);
        return version;
    }

    private static CloudVersion Tip(CloudItem item) => item.Versions.OrderByDescending(v => v.Number).First();

    #endregion

    #region Storage

    private void CreateStorage(Exchange x, CloudProject project)
    {
        JObject body = x.JsonBody();
        string name = (string)body.SelectToken("data.attributes.name");
        string folderId = (string)body.SelectToken("data.relationships.target.data.id");

        if (!_store.Folders.Any(f => f.Id == folderId && f.ProjectId == project.Id))
        {
            Error(x, 404, $"No folder {folderId}.");
            return;
        }

        if (string.IsNullOrEmpty(name))
        {
            Error(x, 400, "A storage object needs the file's name.");
            return;
        }

        string key = Guid.NewGuid().ToString() + Path.GetExtension(name);
        var obj = new CloudObject { Key = key, Id = $"urn:adsk.objects:os.object:{CloudStore.Bucket}/{key}" };
        _store.Objects[key] = obj;

        Json(x, 201, Single(new JObject { ["type"] = "objects", ["id"] = obj.Id }));
    }

    private void SignUpload(Exchange x, CloudObject obj)
    {
        // The parts, firstPart and minutesExpiration query values are ignored; exactly one address
        // is given, it points back at this listener rather than at cloud storage, and it never
        // lapses, unlike the expiring presigned addresses APS returns.
        obj.UploadKey = Guid.NewGuid().ToString("N");
        obj.Uploaded = null;

        Json(x, 200, new JObject
        {
            ["uploadKey"] = obj.UploadKey,
            ["urls"] = new JArray(BaseOf(x) + "/signed/upload/" + obj.UploadKey)
        });
    }

    private void PutSignedUpload(Exchange x)
    {
        var obj = _store.Objects.Values.FirstOrDefault(o => o.UploadKey != null && o.UploadKey == x.Segments[2]);
        if (obj == null)
        {
            Error(x, 403, "The signed address is not valid.");
            return;
        }

        obj.Uploaded = x.BodyBytes();
        x.Response.StatusCode = 200;
    }

    private void CompleteUpload(Exchange x, CloudObject obj)
    {
        string uploadKey = (string)x.JsonBody()["uploadKey"];
        if (uploadKey == null || uploadKey != obj.UploadKey || obj.Uploaded == null)
        {
            Error(x, 400, "Nothing was uploaded with this upload key.");
            return;
        }

        obj.Content = obj.Uploaded;
        obj.Uploaded = null;
        obj.UploadKey = null;

        Json(x, 200, new JObject
        {
            ["bucketKey"] = CloudStore.Bucket,
            ["objectKey"] = obj.Key,
            ["objectId"] = obj.Id,
            ["size"] = obj.Content.Length
        });
    }

    private void SignDownload(Exchange x, CloudObject obj)
    {
        if (obj.Content == null)
        {
            Error(x, 404, "The object holds no upload yet.");
            return;
        }

        string downloadKey = Guid.NewGuid().ToString("N");
        // The download key never expires and can be used any number of times, whereas an APS
        // signed download address lapses after a set number of minutes.
        _store.DownloadKeys[downloadKey] = obj.Key;

        Json(x, 200, new JObject
        {
            ["status"] = "complete",
            ["url"] = BaseOf(x) + "/signed/download/" + downloadKey,
            ["size"] = obj.Content.Length
        });
    }

    private void GetSignedDownload(Exchange x)
    {
        if (!_store.DownloadKeys.TryGetValue(x.Segments[2], out string key))
        {
            Error(x, 403, "The signed address is not valid.");
            return;
        }

        byte[] content = _store.Objects[key].Content;
        x.Response.StatusCode = 200;
        x.Response.ContentType = "application/octet-stream";
        x.Response.OutputStream.Write(content, 0, content.Length);
    }

    private bool HasContent(string storageId) =>
        storageId != null && _store.Objects.Values.Any(o => o.Id == storageId && o.Content != null);

    #endregion

    #region Lookups

    private void WithHub(Exchange x, Action<CloudHub> found)
    {
        var hub = _store.Hubs.FirstOrDefault(h => h.Id == x.Segments[3]);
        if (hub == null) Error(x, 404, $"No hub {x.Segments[3]}.");
        else found(hub);
    }

    private void WithHubProject(Exchange x, Action<CloudProject> found)
    {
        var project = _store.Projects.FirstOrDefault(p => p.HubId == x.Segments[3] && p.Id == x.Segments[5]);
        if (project == null) Error(x, 404, $"No project {x.Segments[5]} in hub {x.Segments[3]}.");
        else found(project);
    }

    private void WithProject(Exchange x, Action<CloudProject> found)
    {
        var project = _store.Projects.FirstOrDefault(p => p.Id == x.Segments[3]);
        if (project == null) Error(x, 404, $"No project {x.Segments[3]}.");
        else found(project);
    }

    private void WithFolder(Exchange x, Action<CloudFolder> found)
    {
        var folder = _store.Folders.FirstOrDefault(f => f.ProjectId == x.Segments[3] && f.Id == x.Segments[5]);
        if (folder == null) Error(x, 404, $"No folder {x.Segments[5]}.");
        else found(folder);
    }

    private void WithItem(Exchange x, Action<CloudItem> found)
    {
        var item = _store.Items.FirstOrDefault(i => i.ProjectId == x.Segments[3] && i.Id == x.Segments[5]);
        if (item == null) Error(x, 404, $"No item {x.Segments[5]}.");
        else found(item);
    }

    private void WithObject(Exchange x, Action<CloudObject> found)
    {
        if (x.Segments[3] == CloudStore.Bucket && _store.Objects.TryGetValue(x.Segments[5], out var obj)) found(obj);
        else Error(x, 404, $"No object {x.Segments[5]} in bucket {x.Segments[3]}.");
    }

    #endregion

    #region JSON

    private static JObject Extension(string type, JObject data = null)
    {
        var extension = new JObject { ["type"] = type, ["version"] = "1.0" };
        if (data != null)
            extension["data"] = data;
        return extension;
    }

    private static JObject Relation(string type, string id) => new JObject { ["data"] = new JObject { ["type"] = type, ["id"] = id } };

    private static JObject HubJson(CloudHub hub) => new JObject
    {
        ["type"] = "hubs",
        ["id"] = hub.Id,
        ["attributes"] = new JObject { ["name"] = hub.Name, ["extension"] = Extension(hub.ExtensionType) }
    };

    private static JObject ProjectJson(CloudProject project) => new JObject
    {
        ["type"] = "projects",
        ["id"] = project.Id,
        ["attributes"] = new JObject { ["name"] = project.Name, ["extension"] = Extension(project.ExtensionType) },
        ["relationships"] = new JObject { ["hub"] = Relation("hubs", project.HubId) }
    };

    private static JObject FolderJson(CloudFolder folder)
    {
        var json = new JObject
        {
            ["type"] = "folders",
            ["id"] = folder.Id,
            ["attributes"] = new JObject { ["name"] = folder.Name, ["displayName"] = folder.Name, ["extension"] = Extension("folders:autodesk.bim360:Folder") }
        };
        if (folder.ParentId != null)
            json["relationships"] = new JObject { ["parent"] = Relation("folders", folder.ParentId) };
        return json;
    }

    private static JObject ItemJson(CloudItem item) => new JObject
    {
        ["type"] = "items",
        ["id"] = item.Id,
        ["attributes"] = new JObject { ["displayName"] = Tip(item).Name, ["extension"] = Extension(item.ExtensionType) },
        ["relationships"] = new JObject
        {
            ["tip"] = Relation("versions", Tip(item).Id),
            ["parent"] = Relation("folders", item.FolderId)
        }
    };

    private static JObject VersionJson(CloudVersion version)
    {
        var relationships = new JObject { ["item"] = Relation("items", version.ItemId) };
        if (version.StorageId != null)
            relationships["storage"] = Relation("objects", version.StorageId);

        return new JObject
        {
            ["type"] = "versions",
            ["id"] = version.Id,
            ["attributes"] = new JObject
            {
                ["name"] = version.Name,
                ["displayName"] = version.Name,
                ["versionNumber"] = version.Number,
                ["extension"] = Extension(version.ExtensionType, version.ExtensionData)
            },
            ["relationships"] = relationships
        };
    }

    private static JObject Single(JObject resource) => new JObject { ["jsonapi"] = new JObject { ["version"] = "1.0" }, ["data"] = resource };

    private static JObject List(System.Collections.Generic.IEnumerable<JObject> resources) =>
        new JObject { ["jsonapi"] = new JObject { ["version"] = "1.0" }, ["data"] = new JArray(resources) };

    private static string BaseOf(Exchange x) => "http://" + x.Request.Url.Authority;

    private static void Json(Exchange x, int status, JObject body)
    {
        byte[] bytes = Encoding.UTF8.GetBytes(body.ToString());
        x.Response.StatusCode = status;
        x.Response.ContentType = "application/vnd.api+json";
        x.Response.OutputStream.Write(bytes, 0, bytes.Length);
    }

    private static void Error(Exchange x, int status, string detail) =>
        Json(x, status, new JObject { ["errors"] = new JArray(new JObject { ["status"] = status.ToString(), ["detail"] = detail }) });

    #endregion

    /// <summary>
    /// One request and its answer, with the path cut into unescaped segments.
    /// </summary>
    private sealed class Exchange
    {
        public readonly HttpListenerRequest Request;
        public readonly HttpListenerResponse Response;
        public readonly string[] Segments;
        public readonly NameValueCollection Query;

        public Exchange(HttpListenerContext context)
        {
            Request = context.Request;
            Response = context.Response;

            string raw = Request.RawUrl;
            int queryStart = raw.IndexOf('?');
            string path = queryStart < 0 ? raw : raw.Substring(0, queryStart);
            Segments = path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries).Select(Uri.UnescapeDataString).ToArray();
            Query = HttpUtility.ParseQueryString(queryStart < 0 ? "" : raw.Substring(queryStart + 1));
        }

        /// <summary>
        /// True when the method matches and the path has the pattern's segments, "*" standing for any one.
        /// </summary>
        public bool Is(string method, string pattern)
        {
            string[] parts = pattern.Split('/');
            return Request.HttpMethod == method &&
                   parts.Length == Segments.Length &&
                   parts.Zip(Segments, (part, segment) => part == "*" || part == segment).All(match => match);
        }

        public string Body()
        {
            using (var reader = new StreamReader(Request.InputStream, Encoding.UTF8))
                return reader.ReadToEnd();
        }

        public byte[] BodyBytes()
        {
            using (var memory = new MemoryStream())
            {
                Request.InputStream.CopyTo(memory);
                return memory.ToArray();
            }
        }

        public JObject JsonBody()
        {
            string body = Body();
            return string.IsNullOrWhiteSpace(body) ? new JObject() : JObject.Parse(body);
        }
    }
}
