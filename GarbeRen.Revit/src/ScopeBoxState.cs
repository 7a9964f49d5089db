using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Source/destination scope-box and reference plane state for the convert pipeline.
/// </summary>
public class ScopeBoxState
{
    private Element _ScopeBoxElem;
    private ElementId _NewScopeBoxId;
    private ReferencePlane _FromPlane1;
    private ReferencePlane _FromPlane2;
    private ReferencePlane _DestToPlane1;
    private ReferencePlane _DestToPlane2;
    
    /// <summary>
    /// Nothing is set here. The scope box, its destination id and all four reference planes stay
    /// null until later stages fill them, so each reader must handle null.
    /// </summary>
    public ScopeBoxState()
    {
    }
    /// <summary>
    /// Source design-option scope box element.
    /// </summary>
    public Element ScopeBoxElem { get => _ScopeBoxElem; set => _ScopeBoxElem = value; }
    /// <summary>
    /// ElementId of the scope box in the destination doc.
    /// </summary>
    public ElementId NewScopeBoxId { get => _NewScopeBoxId; set => _NewScopeBoxId = value; }
    /// <summary>
    /// First source reference plane of the extremes pair.
    /// </summary>
    public ReferencePlane FromPlane1 { get => _FromPlane1; set => _FromPlane1 = value; }
    /// <summary>
    /// See <see cref="FromPlane1"/> — second element of the
    /// extremes pair.
    /// </summary>
    public ReferencePlane FromPlane2 { get => _FromPlane2; set => _FromPlane2 = value; }
    /// <summary>
    /// First destination reference plane of the pair.
    /// </summary>
    public ReferencePlane DestToPlane1 { get => _DestToPlane1; set => _DestToPlane1 = value; }
    /// <summary>
    /// Second destination reference plane of the pair.
    /// </summary>
    public ReferencePlane DestToPlane2 { get => _DestToPlane2; set => _DestToPlane2 = value; }
}
