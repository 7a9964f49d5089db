using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
    partial class AutoDimTools
    {
        /// <summary>
        /// Turns off the AutoDim(GarbeRen) markers whose ids are given, by setting their "Show"
        /// parameter to AutoDimHidden. Runs inside the caller's transaction (AddExtAutoDims, after
        /// every view has its dimensions). Ids that no longer name an element, and markers of an
        /// older family without "Show", are skipped.
        /// </summary>
        public static void HideAutoDimFamilies(Document doc, List<ElementId> autoDimFamilyIds)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(HideAutoDimFamilies)}", null);
            foreach (ElementId id in autoDimFamilyIds)
            {
                Parameter showParam = doc.GetElement(id)?.LookupParameter(GarbeRenDefaults.AutoDimShowParam);
                if (showParam == null || showParam.IsReadOnly)
                    continue;
                showParam.Set(GarbeRenDefaults.AutoDimHidden);
            }
        }
    }
}
