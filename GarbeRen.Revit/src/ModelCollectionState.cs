using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Source-doc model element collection state for the convert pipeline.
/// </summary>
public class ModelCollectionState
{
    private List<ElementId> _DesignOptionElemIds;
    private List<ElementId> _MainModelElemIds;
    private BoundingBoxXYZ _SourceBb;
    
    /// <summary>
    /// Both id lists start empty. SourceBb stays null until a stage computes it, so code running
    /// before that must not dereference it.
    /// </summary>
    public ModelCollectionState()
    {
        DesignOptionElemIds = new List<ElementId>();
        MainModelElemIds = new List<ElementId>();
    }
    /// <summary>
    /// Model element ids of the selected design options.
    /// </summary>
    public List<ElementId> DesignOptionElemIds { get => _DesignOptionElemIds; set => _DesignOptionElemIds = value; }
    /// <summary>
    /// Main model element ids.
    /// </summary>
    public List<ElementId> MainModelElemIds { get => _MainModelElemIds; set => _MainModelElemIds = value; }
    /// <summary>
    /// Combined bounding box of the source elements.
    /// </summary>
    public BoundingBoxXYZ SourceBb { get => _SourceBb; set => _SourceBb = value; }
}
