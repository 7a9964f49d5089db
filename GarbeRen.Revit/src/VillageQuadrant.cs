using System.Collections.Generic;
using System.Diagnostics;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
namespace GarbeRen.Revit
{
    //---------------------------------------------------------
    // VillageQuadrant.cs
    //---------------------------------------------------------
    // One of the four quadrant regions on the master sheet,
    // its placements, and the ChildStackDirection governing
    // how new scope boxes stack within it.
    //---------------------------------------------------------

    public class VillageQuadrant
    {
        /// <summary>
        /// Placements starts as an empty list, so PlacementCount and IsOccupied are valid right
        /// after construction; setting Placements to null would make both throw.
        /// </summary>
        public VillageQuadrant()
        {
            StackDirection = ChildStackDirection.Down;
            Placements = new List<QuadrantPlacement>();
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private QuadrantPosition _Position;

        /// <summary>
        /// Which of the four quadrant slots this instance represents.
        /// </summary>
        public QuadrantPosition Position
        {
            get => _Position;
            set => _Position = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double _CenterX;

        /// <summary>
        /// Center X of this quadrant region (feet). Assigned when quadrants
        /// are positioned on the master sheet.
        /// </summary>
        public double CenterX
        {
            get => _CenterX;
            set => _CenterX = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double _CenterY;

        /// <summary>
        /// Center Y of this quadrant region (feet). Assigned when quadrants
        /// are positioned on the master sheet.
        /// </summary>
        public double CenterY
        {
            get => _CenterY;
            set => _CenterY = value;
        }

        /// <summary>
        /// True once at least one RuleCode has been placed in this quadrant.
        /// Derived from the count of QuadrantPlacement entries, not stored
        /// independently — keeps the two from drifting out of sync.
        /// </summary>
        public bool IsOccupied
        {
            // Adding to or removing from Placements changes occupancy straight away, with no
            // separate flag that has to be kept in step.
            get => PlacementCount > 0;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ChildStackDirection _StackDirection;

        /// <summary>
        /// The direction new scope boxes should be stacked within this
        /// quadrant — the effective "lead direction" for its columns.
        ///
        /// Defaults to Down on every new VillageQuadrant, so even a quadrant
        /// that's never been placed into reports a meaningful value.
        /// </summary>
        public ChildStackDirection StackDirection
        {
            get => _StackDirection;
            set => _StackDirection = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private List<QuadrantPlacement> _Placements;

        /// <summary>
        /// Every placement that has landed in this quadrant, in first-placed
        /// order.
        /// </summary>
        public List<QuadrantPlacement> Placements
        {
            get => _Placements;
            set => _Placements = value;
        }

        /// <summary>
        /// The number of placements currently landed in this quadrant.
        /// </summary>
        public int PlacementCount
        {
            get => Placements.Count;
        }

        /// <summary>
        /// The label for combo displays, updated to reflect how full this
        /// quadrant already is.
        /// </summary>
        public string DisplayLabel
        {
            // An empty quadrant shows only its name, such as "Upper Left"; one holding 3
            // placements shows "Upper Left — 3 option(s)".
            get
            {
                if (IsOccupied)
                    return $"{QuadrantPositionExtensions.ToLabel(Position)} — {PlacementCount} option(s)";
                else
                    return QuadrantPositionExtensions.ToLabel(Position);
            }
        }
    }
}
