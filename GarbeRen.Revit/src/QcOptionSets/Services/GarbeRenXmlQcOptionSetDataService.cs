/*
 * Implements the QC option set data service by passing each operation to GarbeRenXml along with
 * the lspec path captured at construction. A debug line is logged before each call. Results pass
 * straight through: each bool method reports exactly what GarbeRenXml returns, and no exception is
 * caught here.
 */
using System.Collections.Generic;

namespace GarbeRen.Revit.QcOptionSets.Services;

/// <summary>
/// Thin adapter: every call reads or writes the given lspec file through GarbeRenXml; nothing is
/// cached here, so each GetAll goes back to GarbeRenXml.
/// </summary>
public class GarbeRenXmlQcOptionSetDataService : IQcOptionSetDataService
{
    private readonly string _lspecFile;

    /// <summary>
    /// The path is stored as given, with no null or existence check. A bad path only shows up when
    /// a later call reaches GarbeRenXml.
    /// </summary>
    public GarbeRenXmlQcOptionSetDataService(string lspecFile)
    {
        Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.New");
        _lspecFile = lspecFile;
    }

    public List<GarbeRen.Common.Models.QcOptionSetItem> GetAll()
    {
        Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.GetAll");
        return GarbeRen.Common.GarbeRenXml.GetQcOptionSetItems(_lspecFile);
    }

    public bool Add(GarbeRen.Common.Models.QcOptionSetItem item)
    {
        Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.Add");
        return GarbeRen.Common.GarbeRenXml.AddQcOptionSetItem(_lspecFile, item);
    }

    /// <summary>
    /// QcAnalyzeOrchestrator.PersistMergeResult calls this with the same item as both oldItem and
    /// newItem.
    /// </summary>
    public bool Edit(GarbeRen.Common.Models.QcOptionSetItem oldItem, GarbeRen.Common.Models.QcOptionSetItem newItem)
    {
        Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.Edit");
        return GarbeRen.Common.GarbeRenXml.EditQcOptionSetItem(_lspecFile, oldItem, newItem);
    }

    public bool Delete(GarbeRen.Common.Models.QcOptionSetItem item)
    {
        Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.Delete");
        return GarbeRen.Common.GarbeRenXml.DelQcOptionSetItem(_lspecFile, item);
    }

    /// <summary>
    /// Uses a separate GarbeRenXml entry point from Edit and takes just the one item.
    /// </summary>
    public bool SaveStatus(GarbeRen.Common.Models.QcOptionSetItem item)
    {
        Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.SaveStatus");
        return GarbeRen.Common.GarbeRenXml.SaveQcOptionSetItemStatus(_lspecFile, item);
    }
}
