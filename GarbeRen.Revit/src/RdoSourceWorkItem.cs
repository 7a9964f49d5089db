/*
 * Carries one source model through the convert pipeline as a plain mutable record: its path and
 * Revit document with a close flag, the chosen design options, a delete-originals flag, two target
 * reference planes, two parameter names, a set of option ids, two gap values and an optional
 * column to append to.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// One source model to convert, with its selected options and placement settings.
/// </summary>
internal class RdoSourceWorkItem
{
    private string _SrcPath;
    private Document _SrcDoc;
    private bool _NeedsClose;
    private List<DesignOption> _SelectedOptions;
    private bool _DeleteOriginals;
    private ReferencePlane _ToPlane1;
    private ReferencePlane _ToPlane2;
    private string _OptionNameParamName;
    private string _PrefixParamName;
    private HashSet<ElementId> _IncludeMMByOptionId;
    private double _OptionGapFt;
    private double _FileGapFt;
    private RdoAppendColumnInfo _AppendToColumn;

    public RdoSourceWorkItem()
    {
        // Only this set is created here; SelectedOptions, SrcDoc, both planes and AppendToColumn
        // stay null until assigned.
        IncludeMMByOptionId = new HashSet<ElementId>();
        // Both gaps start as NaN rather than zero, so an unset gap differs from a zero one; NaN is
        // unequal to every value, itself included, so tests must use double.IsNaN.
        OptionGapFt = double.NaN;
        FileGapFt = double.NaN;
    }
    public string SrcPath { get => _SrcPath; set => _SrcPath = value; }
    public Document SrcDoc { get => _SrcDoc; set => _SrcDoc = value; }
    public bool NeedsClose { get => _NeedsClose; set => _NeedsClose = value; }
    public List<DesignOption> SelectedOptions { get => _SelectedOptions; set => _SelectedOptions = value; }
    public bool DeleteOriginals { get => _DeleteOriginals; set => _DeleteOriginals = value; }
    public ReferencePlane ToPlane1 { get => _ToPlane1; set => _ToPlane1 = value; }
    public ReferencePlane ToPlane2 { get => _ToPlane2; set => _ToPlane2 = value; }
    public string OptionNameParamName { get => _OptionNameParamName; set => _OptionNameParamName = value; }
    public string PrefixParamName { get => _PrefixParamName; set => _PrefixParamName = value; }
    public HashSet<ElementId> IncludeMMByOptionId { get => _IncludeMMByOptionId; set => _IncludeMMByOptionId = value; }
    public double OptionGapFt { get => _OptionGapFt; set => _OptionGapFt = value; }
    public double FileGapFt { get => _FileGapFt; set => _FileGapFt = value; }
    public RdoAppendColumnInfo AppendToColumn { get => _AppendToColumn; set => _AppendToColumn = value; }
}
