using System.Collections.Generic;
using System.Diagnostics;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
namespace GarbeRen.Revit
{
    //---------------------------------------------------------
    // MasterProjectContext.cs
    //---------------------------------------------------------
    // DESCRIPTION:
    // Central data context passed through the pipeline
    // phases. Accumulates state as each phase completes.
    //---------------------------------------------------------

    public class MasterProjectContext
    {
        /// <summary>
        /// Every list starts empty rather than null, so a phase can read or append to
        /// BoundaryPoints, CollectedElemIds, CopyRuleCodes or ChildRuleCodes before any earlier
        /// phase has filled them.
        /// </summary>
        public MasterProjectContext()
        {
            // A fresh context targets a new quadrant; ExistingScopeBoxId stays InvalidElementId
            // until a repeat run supplies a real scope box.
            Mode = MasterProjectPlacementMode.NewQuadrant;
            ExistingScopeBoxId = ElementId.InvalidElementId;
            // Text fields start as empty strings, so callers can test for "nothing set" with a
            // length check instead of a null check.
            RuleCode = string.Empty;
            DisplayName = string.Empty;
            BoundaryPoints = new List<XYZ>();
            CollectedElemIds = new List<ElementId>();
            // CopyCount 0 with ChildCount 1 means a default run makes the base placement plus one
            // child and no repeated parent copies.
            CopyCount = 0;
            // Both gaps default to 110 feet and are added on top of the measured box size, so two
            // 200-foot-wide boxes sit 310 feet apart center to center.
            CopyGapFeet = 110.0;
            CopyRuleCodes = new List<string>();
            // Parents stack Down and children go Right by default, so the two kinds of stacking
            // run along different axes unless a caller changes one of them.
            StackDirection = ChildStackDirection.Down;
            ChildCount = 1;
            ChildGapFeet = 110.0;
            ChildDirection = ChildStackDirection.Right;
            ChildRuleCodes = new List<string>();
            // The counters start at zero and are filled in as phases run, so reading them before
            // the run finishes gives partial totals.
            MovedElementCount = 0;
            TotalPlacementsCreated = 0;
            // An empty ErrorMessage means no phase has reported a failure yet; any non-empty value
            // marks the run as failed.
            ErrorMessage = string.Empty;
        }

        /// <summary>
        /// Hiding the backing fields in the debugger leaves only the public properties on view, so
        /// each value is not listed twice.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private Document _Doc;

        /// <summary>
        /// The open Revit document.
        /// </summary>
        public Document Doc
        {
            get => _Doc;
            set => _Doc = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private MasterProjectPlacementMode _Mode;

        /// <summary>
        /// Determines whether a target quadrant is newly occupied or filled with
        /// another retargeted sample at the same quadrant.
        /// </summary>
        public MasterProjectPlacementMode Mode
        {
            get => _Mode;
            set => _Mode = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ElementId _ExistingScopeBoxId;

        /// <summary>
        /// The already-retargeted sample scope box to fill around when Mode is
        /// RepeatWithinExistingQuadrant.
        /// </summary>
        public ElementId ExistingScopeBoxId
        {
            get => _ExistingScopeBoxId;
            set => _ExistingScopeBoxId = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _RuleCode;

        /// <summary>
        /// Production rule code being processed (e.g. "120.350.00").
        /// </summary>
        public string RuleCode
        {
            get => _RuleCode;
            set => _RuleCode = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _DisplayName;

        /// <summary>
        /// Human-readable label for the scope box.
        /// </summary>
        public string DisplayName
        {
            get => _DisplayName;
            set => _DisplayName = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private List<XYZ> _BoundaryPoints;

        /// <summary>
        /// The four corners of the extents-only boundary box (CW order, Z=0).
        /// Populated in Phase 1.
        /// </summary>
        public List<XYZ> BoundaryPoints
        {
            get => _BoundaryPoints;
            set => _BoundaryPoints = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private List<ElementId> _CollectedElemIds;

        /// <summary>
        /// All ElemIds inside the boundary, excluding inview elements.
        /// Populated in Phase 1.
        /// </summary>
        public List<ElementId> CollectedElemIds
        {
            get => _CollectedElemIds;
            set => _CollectedElemIds = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private BoundingBoxXYZ _SourceBoundingBox;

        /// <summary>
        /// Source scope box bounding box at build time.
        /// </summary>
        public BoundingBoxXYZ SourceBoundingBox
        {
            get => _SourceBoundingBox;
            set => _SourceBoundingBox = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private VillageQuadrant _TargetQuadrant;

        /// <summary>
        /// The VillageQuadrant being populated in this build.
        /// </summary>
        public VillageQuadrant TargetQuadrant
        {
            get => _TargetQuadrant;
            set => _TargetQuadrant = value;
        }

        /// <summary>
        /// Translation holds no value until Phase 3 assigns it, so earlier phases must not read it.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private XYZ _Translation;

        /// <summary>
        /// Total translation vector applied to all elements and the reference
        /// planes: quadrant center minus source box center, plus PlacementOffset.
        /// Populated in Phase 3.
        /// </summary>
        public XYZ Translation
        {
            get => _Translation;
            set => _Translation = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int _CopyCount;

        /// <summary>
        /// Number of additional repeated placements after the first placement. When
        /// greater than zero, the pipeline chains copies along the requested axis
        /// and places the parent scope box at the center of the stacked group.
        /// </summary>
        public int CopyCount
        {
            get => _CopyCount;
            set => _CopyCount = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double _CopyGapFeet;

        /// <summary>
        /// Extra gap inserted between repeated parent placements, in feet. This is
        /// added on top of the measured scope-box width/height.
        /// </summary>
        public double CopyGapFeet
        {
            get => _CopyGapFeet;
            set => _CopyGapFeet = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private List<string> _CopyRuleCodes;

        /// <summary>
        /// Optional WPF-supplied parent rule codes to cycle through for the repeated
        /// parent placements.
        /// </summary>
        public List<string> CopyRuleCodes
        {
            get => _CopyRuleCodes;
            set => _CopyRuleCodes = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ChildStackDirection _StackDirection;

        /// <summary>
        /// Direction used to stack the parent group when CopyCount is greater than
        /// zero.
        /// </summary>
        public ChildStackDirection StackDirection
        {
            get => _StackDirection;
            set => _StackDirection = value;
        }

        /// <summary>
        /// Zero is the "not set" marker here, so a real base center lying exactly on X = 0 cannot
        /// be asked for and falls back to the quadrant center instead.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double _PlacementBaseX;

        /// <summary>
        /// Base center X used when stacking a parent group outside a populated
        /// quadrant. Zero means "use the target quadrant center".
        /// </summary>
        public double PlacementBaseX
        {
            get => _PlacementBaseX;
            set => _PlacementBaseX = value;
        }

        /// <summary>
        /// The same zero rule applies to Y; the two axes are checked separately, so a base of (0,
        /// 50) uses the quadrant center X with a Y of 50.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double _PlacementBaseY;

        /// <summary>
        /// Base center Y used when stacking a parent group outside a populated
        /// quadrant. Zero means "use the target quadrant center".
        /// </summary>
        public double PlacementBaseY
        {
            get => _PlacementBaseY;
            set => _PlacementBaseY = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int _ChildCount;

        /// <summary>
        /// Number of additional child scope boxes to place around the parent.
        /// </summary>
        public int ChildCount
        {
            get => _ChildCount;
            set => _ChildCount = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double _ChildGapFeet;

        /// <summary>
        /// Extra gap inserted on the chosen child axis, in feet. Child scope boxes
        /// are spaced by the captured parent scope-box trim length plus this gap.
        /// </summary>
        public double ChildGapFeet
        {
            get => _ChildGapFeet;
            set => _ChildGapFeet = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ChildStackDirection _ChildDirection;

        /// <summary>
        /// Single shared direction passed into this pipeline run. The WPF layer
        /// captures one direction for the whole batch.
        /// </summary>
        public ChildStackDirection ChildDirection
        {
            get => _ChildDirection;
            set => _ChildDirection = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private List<string> _ChildRuleCodes;

        /// <summary>
        /// Optional WPF-supplied child rule codes to cycle through for the newly
        /// built child scope boxes.
        /// </summary>
        public List<string> ChildRuleCodes
        {
            get => _ChildRuleCodes;
            set => _ChildRuleCodes = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private Element _TemplateScopeBox;

        /// <summary>
        /// The source scope box Element from the living document.
        /// Used in Phase 6 to copy the extents box into the master document.
        /// Populated in Phase 1.
        /// </summary>
        public Element TemplateScopeBox
        {
            get => _TemplateScopeBox;
            set => _TemplateScopeBox = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private Element _NewScopeBox;

        /// <summary>
        /// The newly created scope box Element in the master document.
        /// Populated in Phase 6.
        /// </summary>
        public Element NewScopeBox
        {
            get => _NewScopeBox;
            set => _NewScopeBox = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ElementId _NewScopeBoxId;

        /// <summary>
        /// ElementId of the newly created scope box in the master document.
        /// Used to stamp GlobalParamQuadrantId in Phase 7.
        /// </summary>
        public ElementId NewScopeBoxId
        {
            get => _NewScopeBoxId;
            set => _NewScopeBoxId = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ReferencePlane _FromPlaneX;

        /// <summary>
        /// References reference plane on the scope box edge (dimension origin).
        /// </summary>
        public ReferencePlane FromPlaneX
        {
            get => _FromPlaneX;
            set => _FromPlaneX = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ReferencePlane _FromPlaneY;

        /// <summary>
        /// References reference plane on the scope box edge (dimension origin), Y axis.
        /// </summary>
        public ReferencePlane FromPlaneY
        {
            get => _FromPlaneY;
            set => _FromPlaneY = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ReferencePlane _ToPlaneX;

        /// <summary>
        /// References reference plane at the quadrant boundary (dimension target).
        /// </summary>
        public ReferencePlane ToPlaneX
        {
            get => _ToPlaneX;
            set => _ToPlaneX = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ReferencePlane _ToPlaneY;

        /// <summary>
        /// References reference plane at the quadrant boundary (dimension target), Y axis.
        /// </summary>
        public ReferencePlane ToPlaneY
        {
            get => _ToPlaneY;
            set => _ToPlaneY = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int _MovedElementCount;

        /// <summary>
        /// Count of model elements successfully translated in Phase 3.
        /// </summary>
        public int MovedElementCount
        {
            get => _MovedElementCount;
            set => _MovedElementCount = value;
        }

        /// <summary>
        /// This count includes the base placement, so a run with CopyCount 2 and no children
        /// creates 3 placements.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int _TotalPlacementsCreated;

        /// <summary>
        /// Total placements created in the current command run, including the
        /// base placement and any repeated copies or child stacks.
        /// </summary>
        public int TotalPlacementsCreated
        {
            get => _TotalPlacementsCreated;
            set => _TotalPlacementsCreated = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _ErrorMessage;

        /// <summary>
        /// Set if any phase encounters a failure.
        /// </summary>
        public string ErrorMessage
        {
            get => _ErrorMessage;
            set => _ErrorMessage = value;
        }
    }
}
