using System.Collections.Generic;

namespace GarbeRen.Revit;

/// <summary>
/// Layout of an existing column in the destination that sources can be appended to.
/// </summary>
public class RdoAppendColumnInfo
{
    private double _XCentre;
    private int _RowCount;
    private List<string> _RuleCodes;
    private string _DisplayLabel;
    private double _OptionGapFt;

    /// <summary>
    /// RuleCodes starts empty and DisplayLabel null. XCentre, RowCount and OptionGapFt start at 0,
    /// not NaN like the gaps in RdoSourceWorkItem.
    /// </summary>
    public RdoAppendColumnInfo()
    {
        RuleCodes = new List<string>();
    }
    public double XCentre { get => _XCentre; set => _XCentre = value; }
    public int RowCount { get => _RowCount; set => _RowCount = value; }
    public List<string> RuleCodes { get => _RuleCodes; set => _RuleCodes = value; }
    public string DisplayLabel { get => _DisplayLabel; set => _DisplayLabel = value; }
    public double OptionGapFt { get => _OptionGapFt; set => _OptionGapFt = value; }
}
