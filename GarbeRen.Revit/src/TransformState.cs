using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Transformation parameters computed before the copy for the convert pipeline.
/// </summary>
public class TransformState
{
    private Element _TemplateScopeBox;
    /// <summary>
    /// The XYZ values are in Revit internal units. For example, a point 10 ft east is (10, 0, 0).
    /// </summary>
    private Autodesk.Revit.DB.XYZ _XyzTo;
    private Autodesk.Revit.DB.XYZ _QuadrantSlot;
    private Autodesk.Revit.DB.XYZ _Translation;
    private Autodesk.Revit.DB.XYZ _SourceCentroid;
    /// <summary>
    /// The unqualified Transform here resolves to the Revit API type through the using directive.
    /// It is the same type as the fully qualified one on the property.
    /// </summary>
    private Transform _CopyTransform;
    private List<ElementId> _PreCollectedDestDoIds;
    private Autodesk.Revit.DB.DesignOption _TargetOptInDestEarly;
    
    /// <summary>
    /// Only PreCollectedDestDoIds is created here. The points, the translation, the transform, the
    /// scope box and the early design option all stay null until a stage sets them.
    /// </summary>
    public TransformState()
    {
        PreCollectedDestDoIds = new List<ElementId>();
    }
    /// <summary>
    /// The destination scope-box element.
    /// </summary>
    public Element TemplateScopeBox { get => _TemplateScopeBox; set => _TemplateScopeBox = value; }
    /// <summary>
    /// Target point of the copy in the destination doc.
    /// </summary>
    public Autodesk.Revit.DB.XYZ XyzTo { get => _XyzTo; set => _XyzTo = value; }
    /// <summary>
    /// Quadrant slot used to place the copy relative to the scope box.
    /// </summary>
    public Autodesk.Revit.DB.XYZ QuadrantSlot { get => _QuadrantSlot; set => _QuadrantSlot = value; }
    /// <summary>
    /// Solved translation vector.
    /// </summary>
    public Autodesk.Revit.DB.XYZ Translation { get => _Translation; set => _Translation = value; }
    /// <summary>
    /// Source-doc centroid subtracted from the source geometry before the copy.
    /// </summary>
    public Autodesk.Revit.DB.XYZ SourceCentroid { get => _SourceCentroid; set => _SourceCentroid = value; }
    /// <summary>
    /// The transform applied when copying the elements.
    /// </summary>
    public Autodesk.Revit.DB.Transform CopyTransform { get => _CopyTransform; set => _CopyTransform = value; }
    /// <summary>
    /// Destination design-option element ids collected before the copy.
    /// </summary>
    public List<ElementId> PreCollectedDestDoIds { get => _PreCollectedDestDoIds; set => _PreCollectedDestDoIds = value; }
    /// <summary>
    /// Destination design option located early, before the commit.
    /// </summary>
    public Autodesk.Revit.DB.DesignOption TargetOptInDestEarly { get => _TargetOptInDestEarly; set => _TargetOptInDestEarly = value; }
}
