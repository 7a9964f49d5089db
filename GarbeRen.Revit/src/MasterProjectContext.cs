/*
 * Holds the state of the Master Project placement workflow in one mutable object that is passed
 * from step to step: the document and mode, the chosen source rule, the source geometry, the
 * target quadrant or multi-copy settings, child stamping settings, and the elements and counts
 * produced by execution. The class does no work of its own. Every member is a plain get/set
 * property over a private field, so any step can read or overwrite any value at any time. The
 * constructor sets the defaults. List members start empty and never null, while document, geometry
 * and result references start null until a step fills them.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit {
    
    /// <summary>
    /// Carries all accumulated state across the Master Project placement workflow.
    /// </summary>
    public class MasterProjectContext {
        /// <summary>
        /// Not set by the constructor, so it stays null until the caller assigns the active
        /// document.
        /// </summary>
        private Autodesk.Revit.DB.Document _Doc;
        private MasterProjectPlacementMode _Mode;
        private Autodesk.Revit.DB.ElementId _ExistingScopeBoxId;

        // ── Source placement selection ──
        private string _RuleCode;
        private string _DisplayName;

        // ── Source geometry ──
        private System.Collections.Generic.List<Autodesk.Revit.DB.XYZ> _BoundaryPoints;
        /// <summary>
        /// Starts as an empty list. The property hands out this same list, so callers can add ids
        /// in place.
        /// </summary>
        private System.Collections.Generic.List<Autodesk.Revit.DB.ElementId> _CollectedElemIds;
        /// <summary>
        /// Null until a step computes the source bounds. Readers must handle the null case before
        /// the geometry step has run.
        /// </summary>
        private Autodesk.Revit.DB.BoundingBoxXYZ _SourceBoundingBox;

        /// <summary>
        /// Starts as an empty string rather than null, so it can be compared or shown without a
        /// null check.
        /// </summary>
        private string _ErrorMessage;

        // ════════════════════════════════════════════════════════════════════
        // Target Quadrant placement state.
        // ════════════════════════════════════════════════════════════════════

        // Single target-position result.
        private VillageQuadrant _TargetQuadrant;
        /// <summary>
        /// Null by default. It is only meaningful once a single target position has been resolved.
        /// </summary>
        private Autodesk.Revit.DB.XYZ _Translation;

        // Multi-position result.
        private int _CopyCount;
        /// <summary>
        /// Defaults to 110, the same as the child gap. The two values are independent and can be
        /// changed separately.
        /// </summary>
        private double _CopyGapFeet;
        private System.Collections.Generic.List<string> _CopyRuleCodes;
        /// <summary>
        /// Copies default to stacking Down, while children default to Right.
        /// </summary>
        private ChildStackDirection _StackDirection;

        // Placement base position and child stamping state.
        private double _PlacementBaseX;
        /// <summary>
        /// The constructor never assigns the base position, so both coordinates start at the double
        /// default of 0.
        /// </summary>
        private double _PlacementBaseY;
        /// <summary>
        /// Defaults to 1, whereas the copy count starts at 0.
        /// </summary>
        private int _ChildCount;
        private double _ChildGapFeet;
        private ChildStackDirection _ChildDirection;
        private System.Collections.Generic.List<string> _ChildRuleCodes;

        // ════════════════════════════════════════════════════════════════════
        // Results carried from execution into the final summary dialog.
        // ════════════════════════════════════════════════════════════════════

        private Autodesk.Revit.DB.Element _TemplateScopeBox;

        /// <summary>
        /// These references start null, and so does the new scope box id. It is not initialised to
        /// InvalidElementId as the existing scope box id is, so code that reads it before execution
        /// sees null.
        /// </summary>
        private Autodesk.Revit.DB.Element _NewScopeBox;
        private Autodesk.Revit.DB.ElementId _NewScopeBoxId;
        private Autodesk.Revit.DB.ReferencePlane _FromPlaneX;
        private Autodesk.Revit.DB.ReferencePlane _FromPlaneY;
        private Autodesk.Revit.DB.ReferencePlane _ToPlaneX;
        private Autodesk.Revit.DB.ReferencePlane _ToPlaneY;

        /// <summary>
        /// Both counters start at 0 and only change when a caller sets them.
        /// </summary>
        private int _MovedElementCount;
        private int _TotalPlacementsCreated;

        /// <summary>
        /// Sets the workflow defaults. The mode is NewQuadrant, there is no existing scope box,
        /// names are empty, and the lists are empty. Copies start at 0 with a gap of 110 stacking
        /// Down. Children start at 1 with a gap of 110 stacking Right. The result counters are 0
        /// and the error text is empty. Members not listed here keep the CLR defaults, which is
        /// null or 0.
        /// </summary>
        public MasterProjectContext() {
            Mode = MasterProjectPlacementMode.NewQuadrant;
            ExistingScopeBoxId = Autodesk.Revit.DB.ElementId.InvalidElementId;
            RuleCode = string.Empty;
            DisplayName = string.Empty;
            BoundaryPoints = new System.Collections.Generic.List<Autodesk.Revit.DB.XYZ>();
            CollectedElemIds = new System.Collections.Generic.List<Autodesk.Revit.DB.ElementId>();
            CopyCount = 0;
            CopyGapFeet = 110;
            CopyRuleCodes = new System.Collections.Generic.List<string>();
            StackDirection = ChildStackDirection.Down;
            ChildCount = 1;
            ChildGapFeet = 110;
            ChildDirection = ChildStackDirection.Right;
            ChildRuleCodes = new System.Collections.Generic.List<string>();
            MovedElementCount = 0;
            TotalPlacementsCreated = 0;
            ErrorMessage = string.Empty;
        }

        public Autodesk.Revit.DB.Document Doc { 
            get { return _Doc; }
            set { _Doc = value; }
        }

        public MasterProjectPlacementMode Mode { 
            get { return _Mode; }
            set { _Mode = value; }
        }

        /// <summary>
        /// The user-selected scope box ElementId; InvalidElementId by default.
        /// </summary>
        public Autodesk.Revit.DB.ElementId ExistingScopeBoxId { 
            get { return _ExistingScopeBoxId; }
            set { _ExistingScopeBoxId = value; }
        }

        public string RuleCode { 
            get { return _RuleCode; }
            set { _RuleCode = value; }
        }

        public string DisplayName { 
            get { return _DisplayName; }
            set { _DisplayName = value; }
        }

        /// <summary>
        /// The getter returns the live list, not a copy, so any change a caller makes is visible to
        /// every later step. The setter swaps in a new list and accepts null.
        /// </summary>
        public System.Collections.Generic.List<Autodesk.Revit.DB.XYZ> BoundaryPoints { 
            get { return _BoundaryPoints; }
            set { _BoundaryPoints = value; }
        }

        public System.Collections.Generic.List<Autodesk.Revit.DB.ElementId> CollectedElemIds { 
            get { return _CollectedElemIds; }
            set { _CollectedElemIds = value; }
        }

        public Autodesk.Revit.DB.BoundingBoxXYZ SourceBoundingBox { 
            get { return _SourceBoundingBox; }
            set { _SourceBoundingBox = value; }
        }

        public VillageQuadrant TargetQuadrant { 
            get { return _TargetQuadrant; }
            set { _TargetQuadrant = value; }
        }

        public Autodesk.Revit.DB.XYZ Translation { 
            get { return _Translation; }
            set { _Translation = value; }
        }

        public int CopyCount { 
            get { return _CopyCount; }
            set { _CopyCount = value; }
        }

        public double CopyGapFeet { 
            get { return _CopyGapFeet; }
            set { _CopyGapFeet = value; }
        }

        /// <summary>
        /// Like the other lists, it is returned by reference. Its count is not tied to CopyCount by
        /// this class.
        /// </summary>
        public System.Collections.Generic.List<string> CopyRuleCodes { 
            get { return _CopyRuleCodes; }
            set { _CopyRuleCodes = value; }
        }

        public ChildStackDirection StackDirection { 
            get { return _StackDirection; }
            set { _StackDirection = value; }
        }

        // ── Placement base position ──
        public double PlacementBaseX {
            get { return _PlacementBaseX; }
            set { _PlacementBaseX = value; }
        }

        public double PlacementBaseY {
            get { return _PlacementBaseY; }
            set { _PlacementBaseY = value; }
        }

        // ── Child stamping ──
        public int ChildCount {
            get { return _ChildCount; }
            set { _ChildCount = value; }
        }

        public double ChildGapFeet {
            get { return _ChildGapFeet; }
            set { _ChildGapFeet = value; }
        }

        public ChildStackDirection ChildDirection {
            get { return _ChildDirection; }
            set { _ChildDirection = value; }
        }

        /// <summary>
        /// Nothing here keeps this list's length in step with ChildCount. Callers that pair them
        /// must check both.
        /// </summary>
        public System.Collections.Generic.List<string> ChildRuleCodes {
            get { return _ChildRuleCodes; }
            set { _ChildRuleCodes = value; }
        }

        public Autodesk.Revit.DB.Element TemplateScopeBox { 
            get { return _TemplateScopeBox; }
            set { _TemplateScopeBox = value; }
        }

        public Autodesk.Revit.DB.Element NewScopeBox { 
            get { return _NewScopeBox; }
            set { _NewScopeBox = value; }
        }

        public Autodesk.Revit.DB.ElementId NewScopeBoxId { 
            get { return _NewScopeBoxId; }
            set { _NewScopeBoxId = value; }
        }

        public Autodesk.Revit.DB.ReferencePlane FromPlaneX { 
            get { return _FromPlaneX; }
            set { _FromPlaneX = value; }
        }

        public Autodesk.Revit.DB.ReferencePlane FromPlaneY { 
            get { return _FromPlaneY; }
            set { _FromPlaneY = value; }
        }

        public Autodesk.Revit.DB.ReferencePlane ToPlaneX { 
            get { return _ToPlaneX; }
            set { _ToPlaneX = value; }
        }

        public Autodesk.Revit.DB.ReferencePlane ToPlaneY { 
            get { return _ToPlaneY; }
            set { _ToPlaneY = value; }
        }

        public int MovedElementCount { 
            get { return _MovedElementCount; }
            set { _MovedElementCount = value; }
        }

        public int TotalPlacementsCreated { 
            get { return _TotalPlacementsCreated; }
            set { _TotalPlacementsCreated = value; }
        }

        public string ErrorMessage { 
            get { return _ErrorMessage; }
            set { _ErrorMessage = value; }
        }
    }
}
