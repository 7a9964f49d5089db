using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Forge.Model;
using Newtonsoft.Json.Linq;

namespace GarbeRen.Revit.AutoDesk_Platform_Services.Models;

/// <summary>
/// A file in a folder, read from its versions (newest first): the newest version gives its name,
/// its type ("versions:autodesk.core:File", "...:C4RModel" for a Revit cloud model) and the storage
/// object that holds its content.
/// </summary>
public class APSItem : IHubsBrowserItem
{
    /// <summary>
    /// The newest version as JSON, or an empty object when the item has no version.
    /// </summary>
    protected readonly JObject TipVersion;

    public string Id { get; set; }

    public string Name { get; set; }

    public string ProjectId { get; set; }

    public string FolderId { get; set; }

    public string Type { get; set; }

    /// <summary>
    /// The storage object id, e.g. "urn:adsk.objects:os.object:wip.dm.prod/&lt;key&gt;".
    /// </summary>
    public string StorageId { get; set; }

    public string NameWithoutExtension => Path.GetFileNameWithoutExtension(Name);

    public APSFileType FileExtension => Type.Contains("C4RModel") ? APSFileType.Revit_CloudModel : APSFileType.Other;

    public APSItem(string projectId, string folderId, string itemId, List<DynamicDictionary> versions)
    {
        TipVersion = versions?.FirstOrDefault()?.ToJson() ?? new JObject();

        Id = itemId;
        ProjectId = projectId;
        FolderId = folderId;
        Name = (string)(TipVersion.SelectToken("attributes.displayName") ?? TipVersion.SelectToken("attributes.name")) ?? "";
        Type = (string)TipVersion.SelectToken("attributes.extension.type") ?? "";
        StorageId = (string)TipVersion.SelectToken("relationships.storage.data.id");
    }
}
