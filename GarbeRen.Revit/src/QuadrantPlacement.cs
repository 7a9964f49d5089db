using System.Diagnostics;
using Autodesk.Revit.DB;
namespace GarbeRen.Revit
{
    //---------------------------------------------------------
    // QuadrantPlacement.cs
    //---------------------------------------------------------
    // One RuleCode's scope box within a village grid map.
    // Stores the scope box's ElementId plus the master-sheet
    // center point, so a retarget/move command can compute
    // this placement's offset from its owning quadrant's own
    // center without re-deriving slot geometry from scratch.
    //---------------------------------------------------------

    public class QuadrantPlacement
    {
        /// <summary>
        /// ScopeBoxId starts as InvalidElementId and only holds a real element once the placement
        /// has been retargeted.
        /// </summary>
        public QuadrantPlacement()
        {
            RuleCode = string.Empty;
            DisplayName = string.Empty;
            ScopeBoxId = ElementId.InvalidElementId;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _RuleCode;

        /// <summary>
        /// Production rule code claiming this placement (e.g. "120.350.00").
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
        private double _CenterX;

        /// <summary>
        /// This placement's scope box center X (feet), in the same master-
        /// sheet coordinate space as VillageQuadrant.CenterX. Used to compute
        /// a retarget/move offset between two placements.
        /// </summary>
        public double CenterX
        {
            get => _CenterX;
            set => _CenterX = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double _CenterY;

        /// <summary>
        /// This is center Y in the same master-sheet space as VillageQuadrant.CenterY, used with
        /// CenterX to compute offsets between placements.
        /// </summary>
        public double CenterY
        {
            get => _CenterY;
            set => _CenterY = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ElementId _ScopeBoxId;

        /// <summary>
        /// ElementId of this placement's already-retargeted scope box in the
        /// living document. Stays ElementId.InvalidElementId until it has
        /// been retargeted.
        /// </summary>
        public ElementId ScopeBoxId
        {
            get => _ScopeBoxId;
            set => _ScopeBoxId = value;
        }

        /// <summary>
        /// Nothing in this class checks Index against the entry's position in the quadrant's
        /// Placements list, so the code that adds placements has to keep the two in agreement.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int _Index;

        /// <summary>
        /// Insertion order within the owning quadrant: 0 = primary, 1 =
        /// sibling, 2+ = later placements. Preserved so a retarget/move
        /// command can reconstruct the original placement sequence without
        /// re-deriving it from master-sheet coordinates.
        /// </summary>
        public int Index
        {
            get => _Index;
            set => _Index = value;
        }
    }
}
