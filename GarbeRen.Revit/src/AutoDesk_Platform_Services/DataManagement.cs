using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using Autodesk.Forge.Model;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using Newtonsoft.Json.Linq;

namespace GarbeRen.Revit.AutoDesk_Platform_Services;

/// <summary>
/// Client of the cloud's data-management routes: hubs, projects, folders, items and their versions,
/// and files moved through signed storage addresses. Every call that fails raises APSError with the
/// status the service answered (0 when it could not be reached) and returns null or false, so a
/// subscriber learns why.
/// </summary>
public class DataManagement
{
    /// <summary>
    /// The storage bucket of data-management files. Callers pass only the object key of a storage id,
    /// so downloads name this bucket.
    /// </summary>
    private const string StorageBucket = "wip.dm.prod";

    private readonly HttpClient _httpClient;
    private readonly string _baseUrl;

    public static event EventHandler<APSErrorEventArgs> APSError;

    /// <summary>
    /// baseUrl overrides APSSettings.BaseUrl for this instance.
    /// </summary>
    public DataManagement(HttpClient httpClient = null, string baseUrl = null)
    {
        _httpClient = httpClient ?? APSHttp.SharedClient;
        _baseUrl = baseUrl;
    }

    #region Hubs and projects

    public Hubs GetHubs(TokenResponseModel token) =>
        Get(token, "/project/v1/hubs")?.ToObject<Hubs>();

    public Hub GetHub(TokenResponseModel token, string hubId) =>
        Get(token, $"/project/v1/hubs/{APSHttp.Escape(hubId)}")?["data"]?.ToObject<Hub>();

    public Projects GetProjects(TokenResponseModel token, string hubId) =>
        Get(token, $"/project/v1/hubs/{APSHttp.Escape(hubId)}/projects")?.ToObject<Projects>();

    public Project GetProject(TokenResponseModel token, string hubId, string projectId) =>
        Get(token, $"/project/v1/hubs/{APSHttp.Escape(hubId)}/projects/{APSHttp.Escape(projectId)}")?["data"]?.ToObject<Project>();

    public TopFolders GetProjectTopFolders(TokenResponseModel token, string hubId, string projectId) =>
        Get(token, $"/project/v1/hubs/{APSHttp.Escape(hubId)}/projects/{APSHttp.Escape(projectId)}/topFolders")?.ToObject<TopFolders>();

    #endregion

    #region Folders

    public Folder GetFolder(TokenResponseModel token, string hubId, string projectId, string folderId) =>
        Get(token, $"/data/v1/projects/{APSHttp.Escape(projectId)}/folders/{APSHttp.Escape(folderId)}")?["data"]?.ToObject<Folder>();

    /// <summary>
    /// The folder's contents filtered to folders, in the shape of a top-folder list.
    /// </summary>
    public TopFolders GetSubFolders(TokenResponseModel token, string projectId, string folderId) =>
        Get(token, FolderContentsRoute(projectId, folderId, "folders"))?.ToObject<TopFolders>();

    /// <summary>
    /// Looks for a folder named folderName below startingFolderId: among its subfolders only, or,
    /// with AllDirectories, level by level through every folder below it. Returns null when there
    /// is none or a listing fails.
    /// </summary>
    public Folder GetFolderByName(TokenResponseModel token, string hubId, string projectId, string startingFolderId, string folderName, SearchOption searchOpt)
    {
        var level = new List<string> { startingFolderId };

        while (level.Any())
        {
            var nextLevel = new List<string>();
            foreach (string folderId in level)
            {
                var subFolders = GetSubFolders(token, projectId, folderId);
                if (subFolders == null)
                    return null;

                var match = subFolders.Data.FirstOrDefault(folder => (folder.Attributes?.DisplayName ?? folder.Attributes?.Name) == folderName);
                if (match != null)
                    return match;

                nextLevel.AddRange(subFolders.Data.Select(folder => folder.Id));
            }

            if (searchOpt == SearchOption.TopDirectoryOnly)
                return null;
            level = nextLevel;
        }

        return null;
    }

    /// <summary>
    /// The folder is made with the extension type of the project's kind (BIM 360 or plain).
    /// </summary>
    public Folder CreateFolder(TokenResponseModel token, string hubId, string projectId, string projectType, string parentFolderId, string folderName)
    {
        string extensionType = IsBim360(projectType) ? "folders:autodesk.bim360:Folder" : "folders:autodesk.core:Folder";

        var body = new JObject
        {
            ["jsonapi"] = new JObject { ["version"] = "1.0" },
            ["data"] = new JObject
            {
                ["type"] = "folders",
                ["attributes"] = new JObject
                {
                    ["name"] = folderName,
                    ["extension"] = Extension(extensionType)
                },
                ["relationships"] = new JObject { ["parent"] = Relation("folders", parentFolderId) }
            }
        };

        return Post(token, $"/data/v1/projects/{APSHttp.Escape(projectId)}/folders", body)?["data"]?.ToObject<Folder>();
    }

    #endregion

    #region Items and versions

    /// <summary>
    /// The items of a folder, each by its id with its versions, newest first.
    /// </summary>
    public Dictionary<string, List<DynamicDictionary>> GetItemsInFolder(TokenResponseModel token, string projectId, string folderId)
    {
        var contents = Get(token, FolderContentsRoute(projectId, folderId, "items"));
        if (contents == null)
            return null;

        var results = new Dictionary<string, List<DynamicDictionary>>();
        foreach (var item in contents["data"] ?? new JArray())
        {
            string itemId = (string)item["id"];
            var versions = Get(token, $"/data/v1/projects/{APSHttp.Escape(projectId)}/items/{APSHttp.Escape(itemId)}/versions");
            if (versions == null)
                return null;

            results[itemId] = versions["data"]
                .OfType<JObject>()
                .OrderByDescending(version => (int?)version.SelectToken("attributes.versionNumber") ?? 0)
                .Select(version => (DynamicDictionary)new DynamicJsonResponse(version))
                .ToList();
        }

        return results;
    }

    /// <summary>
    /// Makes an item in the folder whose first version holds the uploaded object.
    /// </summary>
    public bool CreateFirstVersion(TokenResponseModel token, string projectId, string folderId, string objectId, string fileName, bool isBim360)
    {
        string kind = isBim360 ? "autodesk.bim360" : "autodesk.core";

        var body = new JObject
        {
            ["jsonapi"] = new JObject { ["version"] = "1.0" },
            ["data"] = new JObject
            {
                ["type"] = "items",
                ["attributes"] = new JObject
                {
                    ["displayName"] = fileName,
                    ["extension"] = Extension($"items:{kind}:File")
                },
                ["relationships"] = new JObject
                {
                    ["tip"] = Relation("versions", "1"),
                    ["parent"] = Relation("folders", folderId)
                }
            },
            ["included"] = new JArray
            {
                new JObject
                {
                    ["type"] = "versions",
                    ["id"] = "1",
                    ["attributes"] = new JObject
                    {
                        ["name"] = fileName,
                        ["extension"] = Extension($"versions:{kind}:File")
                    },
                    ["relationships"] = new JObject { ["storage"] = Relation("objects", objectId) }
                }
            }
        };

        return Post(token, $"/data/v1/projects/{APSHttp.Escape(projectId)}/items", body) != null;
    }

    /// <summary>
    /// Adds a version holding the uploaded object to an existing item.
    /// </summary>
    public bool UpdateVersion(TokenResponseModel token, string projectId, string itemId, string objectId, string fileName, bool isBim360)
    {
        string kind = isBim360 ? "autodesk.bim360" : "autodesk.core";

        var body = NewVersionBody(itemId, fileName, $"versions:{kind}:File");
        ((JObject)body["data"]["relationships"])["storage"] = Relation("objects", objectId);

        return Post(token, $"/data/v1/projects/{APSHttp.Escape(projectId)}/versions", body) != null;
    }

    /// <summary>
    /// Deletes an item the way the service does: by adding a "Deleted" version to it.
    /// </summary>
    public bool DeleteItem(TokenResponseModel token, string projectId, string itemId)
    {
        var body = NewVersionBody(itemId, null, "versions:autodesk.core:Deleted");

        return Post(token, $"/data/v1/projects/{APSHttp.Escape(projectId)}/versions", body) != null;
    }

    #endregion

    #region Upload and download

    /// <summary>
    /// Reserves a storage object for a file about to go into the folder and returns its id
    /// ("urn:adsk.objects:os.object:&lt;bucket&gt;/&lt;object key&gt;").
    /// </summary>
    public string GetObjectKey(TokenResponseModel token, string projectId, string folderId, string fileName)
    {
        var body = new JObject
        {
            ["jsonapi"] = new JObject { ["version"] = "1.0" },
            ["data"] = new JObject
            {
                ["type"] = "objects",
                ["attributes"] = new JObject { ["name"] = fileName },
                ["relationships"] = new JObject { ["target"] = Relation("folders", folderId) }
            }
        };

        return (string)Post(token, $"/data/v1/projects/{APSHttp.Escape(projectId)}/storage", body)?.SelectToken("data.id");
    }

    public SignedS3UploadModel GetSignedS3URL(TokenResponseModel token, string objectId) =>
        Get(token, SignedS3Route(objectId, "signeds3upload"))?.ToObject<SignedS3UploadModel>();

    /// <summary>
    /// Sends the file to a signed address; the address itself carries the permission.
    /// </summary>
    public bool UploadFile(string filePath, string url)
    {
        var request = APSHttp.Request(HttpMethod.Put, url);
        request.Content = new ByteArrayContent(File.ReadAllBytes(filePath));

        return Succeeded(APSHttp.Send(_httpClient, request).Status);
    }

    /// <summary>
    /// Tells the storage service the upload is done; returns the object id the versions point at.
    /// </summary>
    public string CompleteUpload(TokenResponseModel token, string objectId, string uploadKey) =>
        (string)Post(token, SignedS3Route(objectId, "signeds3upload"), new JObject { ["uploadKey"] = uploadKey })?["objectId"];

    /// <summary>
    /// objectKey is the part of a storage id after the bucket.
    /// </summary>
    public string GetSignedS3URLForDownload(TokenResponseModel token, string objectKey) =>
        (string)Get(token, $"/oss/v2/buckets/{StorageBucket}/objects/{APSHttp.Escape(objectKey)}/signeds3download")?["url"];

    /// <summary>
    /// Writes the file at the signed address to fileName in directory.
    /// </summary>
    public bool DownloadFile(string url, string directory, string fileName)
    {
        var (status, _, bytes) = APSHttp.Send(_httpClient, APSHttp.Request(HttpMethod.Get, url), asBytes: true);
        if (!Succeeded(status))
            return false;

        File.WriteAllBytes(Path.Combine(directory, fileName), bytes);
        return true;
    }

    #endregion

    #region Requests

    private string Url(string route) => _baseUrl == null ? APSHttp.Url(route) : _baseUrl.TrimEnd('/') + route;

    private static string FolderContentsRoute(string projectId, string folderId, string type) =>
        $"/data/v1/projects/{APSHttp.Escape(projectId)}/folders/{APSHttp.Escape(folderId)}/contents?filter[type]={type}";

    /// <summary>
    /// The signed-address route of a storage object, from its id.
    /// </summary>
    private static string SignedS3Route(string objectId, string action)
    {
        string bucketAndKey = objectId.Substring(objectId.LastIndexOf(':') + 1);
        int slash = bucketAndKey.IndexOf('/');

        return $"/oss/v2/buckets/{APSHttp.Escape(bucketAndKey.Substring(0, slash))}/objects/{APSHttp.Escape(bucketAndKey.Substring(slash + 1))}/{action}";
    }

    private static bool IsBim360(string projectType) => (projectType ?? "").ToLower().Contains("bim360");

    private static JObject Extension(string type) => new JObject { ["type"] = type, ["version"] = "1.0" };

    private static JObject Relation(string type, string id) => new JObject { ["data"] = new JObject { ["type"] = type, ["id"] = id } };

    private static JObject NewVersionBody(string itemId, string name, string extensionType)
    {
        var attributes = new JObject { ["extension"] = Extension(extensionType) };
        if (name != null)
            attributes["name"] = name;

        return new JObject
        {
            ["jsonapi"] = new JObject { ["version"] = "1.0" },
            ["data"] = new JObject
            {
                ["type"] = "versions",
                ["attributes"] = attributes,
                ["relationships"] = new JObject { ["item"] = Relation("items", itemId) }
            }
        };
    }

    private JObject Get(TokenResponseModel token, string route) =>
        Parse(APSHttp.Send(_httpClient, APSHttp.Request(HttpMethod.Get, Url(route), token?.AccessToken)));

    private JObject Post(TokenResponseModel token, string route, JObject body)
    {
        var request = APSHttp.Request(HttpMethod.Post, Url(route), token?.AccessToken);
        request.Content = new StringContent(body.ToString(), Encoding.UTF8, "application/vnd.api+json");

        return Parse(APSHttp.Send(_httpClient, request));
    }

    private static JObject Parse((HttpStatusCode Status, string Body, byte[] Bytes) response)
    {
        if (!Succeeded(response.Status, response.Body))
            return null;

        try
        {
            return JObject.Parse(response.Body);
        }
        catch (Exception ex)
        {
            RaiseError(0, ex.Message);
            return null;
        }
    }

    private static bool Succeeded(HttpStatusCode status, string body = null)
    {
        if (APSHttp.IsSuccess(status))
            return true;

        RaiseError(status, body);
        return false;
    }

    private static void RaiseError(HttpStatusCode status, string message) =>
        APSError?.Invoke(null, new APSErrorEventArgs(status) { ErrorMessage = message });

    #endregion
}
