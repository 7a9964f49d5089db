// Stand-in for the cloud's stored data (APS): the in-memory hubs, projects, folders, items with
// their versions, storage objects and the sign-in state of the ApsCloud stand-in server.
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace ApsCloud;

public class CloudHub
{
    public string Id, Name, ExtensionType;
}

public class CloudProject
{
    public string Id, HubId, Name, ExtensionType;
    public List<string> TopFolderIds = new List<string>();
}

public class CloudFolder
{
    public string Id, ProjectId, ParentId, Name;
}

public class CloudItem
{
    public string Id, ProjectId, FolderId, ExtensionType;
    public List<CloudVersion> Versions = new List<CloudVersion>();
}

public class CloudVersion
{
    public string Id, ItemId, Name, ExtensionType, StorageId;
    public int Number;
    public JObject ExtensionData;
}

public class CloudObject
{
    public string Key, Id, UploadKey;
    public byte[] Uploaded, Content;
}

public class AuthorizationCode
{
    public string ClientId, RedirectUri, CodeChallenge;
}

/// <summary>
/// Everything the stand-in knows. It starts with one BIM 360 hub holding one project, whose
/// "Project Files" folder holds one Revit cloud model.
/// </summary>
public class CloudStore
{
    public const string Bucket = "wip.dm.prod";

    public readonly List<CloudHub> Hubs = new List<CloudHub>();
    public readonly List<CloudProject> Projects = new List<CloudProject>();
    public readonly List<CloudFolder> Folders = new List<CloudFolder>();
    public readonly List<CloudItem> Items = new List<CloudItem>();
    public readonly Dictionary<string, CloudObject> Objects = new Dictionary<string, CloudObject>();
    public readonly Dictionary<string, string> DownloadKeys = new Dictionary<string, string>();

    public readonly Dictionary<string, AuthorizationCode> Codes = new Dictionary<string, AuthorizationCode>();
    public readonly Dictionary<string, DateTime> AccessTokens = new Dictionary<string, DateTime>();
    public readonly Dictionary<string, string> RefreshTokens = new Dictionary<string, string>();

    public readonly JObject User = new JObject
    {
        ["userId"] = "STANDINUSER",
        ["userName"] = "standin",
        ["emailId"] = "standin.user@example.com",
        ["firstName"] = "Standin",
        ["lastName"] = "User"
    };

    /// <summary>
    /// Every id is built from a new GUID on each start, so ids from one run never match those of
    /// the next, as real ids would.
    /// </summary>
    public CloudStore()
    {
        Hubs.Add(new CloudHub { Id = "b." + Guid.NewGuid(), Name = "Stand-in Hub", ExtensionType = "hubs:autodesk.bim360:Account" });

        var project = new CloudProject { Id = "b." + Guid.NewGuid(), HubId = Hubs[0].Id, Name = "Stand-in Project", ExtensionType = "projects:autodesk.bim360:Project" };
        Projects.Add(project);

        var projectFiles = NewFolder(project.Id, null, "Project Files");
        project.TopFolderIds.Add(projectFiles.Id);

        var model = new CloudItem { Id = NewId("dm.lineage"), ProjectId = project.Id, FolderId = projectFiles.Id, ExtensionType = "items:autodesk.bim360:C4RModel" };
        model.Versions.Add(new CloudVersion
        {
            Id = model.Id.Replace("dm.lineage", "fs.file") + "?version=1",
            ItemId = model.Id,
            Number = 1,
            Name = "Sample.rvt",
            ExtensionType = "versions:autodesk.bim360:C4RModel",
            ExtensionData = new JObject { ["projectGuid"] = Guid.NewGuid().ToString(), ["modelGuid"] = Guid.NewGuid().ToString() }
        });
        Items.Add(model);
    }

    public CloudFolder NewFolder(string projectId, string parentId, string name)
    {
        var folder = new CloudFolder { Id = NewId("fs.folder:co"), ProjectId = projectId, ParentId = parentId, Name = name };
        Folders.Add(folder);
        return folder;
    }

    public static string NewId(string kind) => $"urn:adsk.wipprod:{kind}.{Guid.NewGuid():N}";
}
