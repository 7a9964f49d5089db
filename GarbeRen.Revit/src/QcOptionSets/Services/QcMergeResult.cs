/*
 * Carries the outcome of merging generated QC option set items with stored ones: the full item
 * list plus new, stale and preserved counts, which QcAnalyzeOrchestrator summarises and persists.
 */
using System.Collections.Generic;

namespace GarbeRen.Revit.QcOptionSets.Services;

public class QcMergeResult
{
    private List<GarbeRen.Common.Models.QcOptionSetItem> _AllItems;
    private int _NewCount;
    private int _StaleCount;
    private int _PreservedCount;

    public QcMergeResult()
    {
    }

    /// <summary>
    /// Starts null until assigned; QcAnalyzeOrchestrator reads AllItems.Count directly.
    /// </summary>
    public List<GarbeRen.Common.Models.QcOptionSetItem> AllItems
    {
        get { return _AllItems; }
        set { _AllItems = value; }
    }

    public int NewCount
    {
        get { return _NewCount; }
        set { _NewCount = value; }
    }

    public int StaleCount
    {
        get { return _StaleCount; }
        set { _StaleCount = value; }
    }

    public int PreservedCount
    {
        get { return _PreservedCount; }
        set { _PreservedCount = value; }
    }
}
