using System.Collections.Generic;
using Autodesk.Forge.Model;

namespace GarbeRen.Revit.AutoDesk_Platform_Services.Models;

/// <summary>
/// A Revit cloud model. Its project and model GUIDs, from the newest version, make the cloud path
/// Revit opens or links it by.
/// </summary>
public class APSRevitCloudModel : APSItem
{
    public string ProjectGuid { get; set; }

    public string ModelGuid { get; set; }

    public APSRevitCloudModel(string projectId, string folderId, string itemId, List<DynamicDictionary> versions)
        : base(projectId, folderId, itemId, versions)
    {
        ProjectGuid = (string)TipVersion.SelectToken("attributes.extension.data.projectGuid");
        ModelGuid = (string)TipVersion.SelectToken("attributes.extension.data.modelGuid");
    }
}
