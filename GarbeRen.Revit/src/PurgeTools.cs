using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Purge Unused for solved models.
/// </summary>
public static class PurgeTools
{
    /// <summary>
    /// Fills ids with what Revit's Purge Unused would remove (element types nothing uses). Returns
    /// false, with an empty list, when the document cannot tell.
    /// </summary>
    public static bool GetPurgeableElements(Document doc, ref ICollection<ElementId> ids)
    {
        Logger.LogDebug($"{nameof(PurgeTools)}.{nameof(GetPurgeableElements)}");
        try
        {
            ids = doc.GetUnusedElements(new HashSet<ElementId>()).ToList();
            return true;
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
            ids = new List<ElementId>();
            return false;
        }
    }
}
