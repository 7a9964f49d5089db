using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Element lookups of the solve and the settings dialogs: element checks, room tags with
    /// leaders, and the PDF export settings and sheet sets offered for lot jobs and QC exports.
    /// </summary>
    public sealed partial class ProjectTools
    {
        /// <summary>True when the element is live and still in the document.</summary>
        public static bool IsElementValidAndExists(Document doc, Element element)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(IsElementValidAndExists)}");
            return element != null && element.IsValidObject && element.Id != null
                && element.Id != ElementId.InvalidElementId && doc.GetElement(element.Id) != null;
        }

        /// <summary>The room tags that show a leader.</summary>
        public static List<RoomTag> GetRoomTagsHaveLeaderOn(Document doc)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetRoomTagsHaveLeaderOn)}");
            return new FilteredElementCollector(doc)
                .OfCategory(BuiltInCategory.OST_RoomTags)
                .WhereElementIsNotElementType()
                .OfType<RoomTag>()
                .Where(tag => tag.HasLeader)
                .ToList();
        }

        /// <summary>
        /// The PDF export settings of the model by name, led by an empty entry (no setting chosen)
        /// when includeEmpty is set.
        /// </summary>
        public static List<ExportPDFSettingsModel> GetExportPDFSettingsList(Document doc, bool includeEmpty)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetExportPDFSettingsList)}");
            var result = new List<ExportPDFSettingsModel>();
            if (includeEmpty)
                result.Add(new ExportPDFSettingsModel());
            result.AddRange(new FilteredElementCollector(doc)
                .OfClass(typeof(ExportPDFSettings))
                .Cast<ExportPDFSettings>()
                .OrderBy(settings => settings.Name)
                .Select(settings => new ExportPDFSettingsModel(settings)));
            return result;
        }

        /// <summary>The saved sheet sets of the model by name.</summary>
        public static List<ViewSheetSetModel> GetViewSheetSetList(Document doc)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetViewSheetSetList)}");
            return new FilteredElementCollector(doc)
                .OfClass(typeof(ViewSheetSet))
                .Cast<ViewSheetSet>()
                .OrderBy(set => set.Name)
                .Select(set => new ViewSheetSetModel(set))
                .ToList();
        }
    }
}
