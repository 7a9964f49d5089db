using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Source-doc detail collection state for the convert pipeline.
/// </summary>
public class DetailCollectionState
{
    private Dictionary<string, List<ElementId>> _PerViewDetailIds;
    private HashSet<ElementId> _SeenAcrossViews;
    private HashSet<ElementId> _EligibleSet;
    private HashSet<string> _ViewsNeedingReexpose;
    private HashSet<string> _DoSpecificViewUniqueIds;
    private List<View> _PlanViews;
    private List<View> _ElevationViews;
    
    /// <summary>
    /// Only four collections are created here. EligibleSet, PlanViews and ElevationViews stay null
    /// until a stage assigns them, so readers must check for null first.
    /// </summary>
    public DetailCollectionState()
    {
        // Each list holds one view's ids. A view with no detail elements may have no entry at all,
        // so look it up with TryGetValue.
        PerViewDetailIds = new Dictionary<string, List<ElementId>>();
        // Being a set, adding an id twice has no effect. That is what lets a later view skip ids
        // already captured for an earlier one.
        SeenAcrossViews = new HashSet<ElementId>();
        ViewsNeedingReexpose = new HashSet<string>();
        // This starts empty, which per its summary means the run is not in design-option-specific
        // mode until a stage fills it.
        DoSpecificViewUniqueIds = new HashSet<string>();
    }
    /// <summary>
    /// Detail element ids collected per view.
    /// </summary>
    public Dictionary<string, List<ElementId>> PerViewDetailIds { get => _PerViewDetailIds; set => _PerViewDetailIds = value; }
    /// <summary>
    /// Detail element ids already captured, used to de-duplicate across views.
    /// </summary>
    public HashSet<ElementId> SeenAcrossViews { get => _SeenAcrossViews; set => _SeenAcrossViews = value; }
    /// <summary>
    /// Ids eligible for the per-view detail walk.
    /// </summary>
    public HashSet<ElementId> EligibleSet { get => _EligibleSet; set => _EligibleSet = value; }
    /// <summary>
    /// UniqueIds of views whose option visibility is set again after the copy.
    /// </summary>
    public HashSet<string> ViewsNeedingReexpose { get => _ViewsNeedingReexpose; set => _ViewsNeedingReexpose = value; }
    /// <summary>
    /// UniqueIds of the views to restrict to in design-option-specific mode; empty otherwise.
    /// </summary>
    public HashSet<string> DoSpecificViewUniqueIds { get => _DoSpecificViewUniqueIds; set => _DoSpecificViewUniqueIds = value; }
    /// <summary>
    /// Plan views collected by the view walker.
    /// </summary>
    public List<View> PlanViews { get => _PlanViews; set => _PlanViews = value; }
    /// <summary>
    /// Elevation views collected by the same walker as <c>PlanViews</c>.
    /// </summary>
    public List<View> ElevationViews { get => _ElevationViews; set => _ElevationViews = value; }
}
