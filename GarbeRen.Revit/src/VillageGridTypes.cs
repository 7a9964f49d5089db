/*
 * Provides the small value types used to place items on a village grid. These are direction
 * helpers that turn a stacking direction into an XY offset or a label, grid settings with default
 * offsets and gap, quadrants that hold a center and a list of placements, and the per-placement
 * record. A VillageQuadrant owns its list of QuadrantPlacement items. It derives its occupied
 * flag, count and combo-box label from that list on every read, so nothing is cached. The label
 * helpers fall back to the enum's own text, while the vector helper throws for values it does not
 * know.
 */
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.DB;

namespace GarbeRen.Revit {
    // ════════════════════════════════════════════════════════════════════
    // ChildStackDirection helpers: offset vector and display label.
    // ════════════════════════════════════════════════════════════════════
    public static class ChildStackDirectionExtensions {
        /// <summary>
        /// These constants are what ToLabel returns, so callers that compare against labels should
        /// use them rather than retyping the text.
        /// </summary>
        public const string RightLabel = "Right (+X)";
        public const string LeftLabel = "Left (-X)";
        public const string UpLabel = "Up (+Y)";
        public const string DownLabel = "Down (-Y)";

        /// <summary>
        /// Returns an offset of the given length along one plan axis, with Z always 0. For example,
        /// Down with distance 110 gives (0, -110, 0), and Right with 110 gives (110, 0, 0). A
        /// negative distance simply reverses the result, because the sign is applied as given.
        /// </summary>
        public static XYZ ToVector(ChildStackDirection direction, double distance) {
            Logger.LogDebug("ChildStackDirectionExtensions.ToVector");
            switch (direction) {
                case ChildStackDirection.Right:
                    return new XYZ(distance, 0.0, 0.0);
                case ChildStackDirection.Left:
                    return new XYZ(-distance, 0.0, 0.0);
                case ChildStackDirection.Up:
                    return new XYZ(0.0, distance, 0.0);
                case ChildStackDirection.Down:
                    return new XYZ(0.0, -distance, 0.0);
                default:
                    // An undefined enum value has no offset; fail loudly instead of returning a wrong position.
                    string message = "Unrecognized " + nameof(ChildStackDirection) + " (raw value " + ((int)direction).ToString() + "); refusing to compute a placement offset.";
                    Logger.LogWarning("ChildStackDirectionExtensions.ToVector: " + message);
                    throw new System.ArgumentOutOfRangeException(nameof(direction), direction, message);
            }
        }

        /// <summary>
        /// Never throws. An undefined value falls through to the enum's ToString, which yields the
        /// raw number as text.
        /// </summary>
        public static string ToLabel(ChildStackDirection direction) {
            Logger.LogDebug("ChildStackDirectionExtensions.ToLabel");
            switch (direction) {
                case ChildStackDirection.Right:
                    return RightLabel;
                case ChildStackDirection.Left:
                    return LeftLabel;
                case ChildStackDirection.Up:
                    return UpLabel;
                case ChildStackDirection.Down:
                    return DownLabel;
                default:
                    return direction.ToString();
            }
        }
    }

    // ════════════════════════════════════════════════════════════════════
    // Village grid settings — quadrant offsets and gap between quadrants.
    // ════════════════════════════════════════════════════════════════════
    public class VillageGridSettings {
        /// <summary>
        /// The defaults are 300 for each offset and 10 for the gap. No setter checks range or sign,
        /// so zero or negative values are stored as given.
        /// </summary>
        private double _QuadrantOffsetX;
        private double _QuadrantOffsetY;
        private double _Gap;

        public VillageGridSettings() {
            QuadrantOffsetX = 300;
            QuadrantOffsetY = 300;
            Gap = 10;
        }

        public double QuadrantOffsetX { 
            get { return _QuadrantOffsetX; }
            set { _QuadrantOffsetX = value; }
        }

        public double QuadrantOffsetY { 
            get { return _QuadrantOffsetY; }
            set { _QuadrantOffsetY = value; }
        }

        public double Gap { 
            get { return _Gap; }
            set { _Gap = value; }
        }
    }

    // ════════════════════════════════════════════════════════════════════
    // Village quadrant — a quadrant position with its center, stacking
    // direction and the placements it hosts.
    // ════════════════════════════════════════════════════════════════════
    public class VillageQuadrant {
        private QuadrantPosition _Position;
        private double _CenterX;
        private double _CenterY;
        private ChildStackDirection _StackDirection;
        private System.Collections.Generic.List<QuadrantPlacement> _Placements;

        /// <summary>
        /// Stacking defaults to Down and the placement list starts empty. Position and center are
        /// not set, so they take the enum's zero value and 0.0.
        /// </summary>
        public VillageQuadrant() {
            StackDirection = ChildStackDirection.Down;
            Placements = new System.Collections.Generic.List<QuadrantPlacement>();
        }

        public QuadrantPosition Position { 
            get { return _Position; }
            set { _Position = value; }
        }

        public double CenterX { 
            get { return _CenterX; }
            set { _CenterX = value; }
        }

        public double CenterY { 
            get { return _CenterY; }
            set { _CenterY = value; }
        }

        /// <summary>
        /// Computed on each read from the list count, so adding or removing placements changes it
        /// at once without any separate update.
        /// </summary>
        public bool IsOccupied => PlacementCount > 0;

        public ChildStackDirection StackDirection { 
            get { return _StackDirection; }
            set { _StackDirection = value; }
        }

        /// <summary>
        /// The setter accepts null, but PlacementCount, IsOccupied and DisplayLabel all read
        /// Placements.Count and would then throw NullReferenceException.
        /// </summary>
        public System.Collections.Generic.List<QuadrantPlacement> Placements { 
            get { return _Placements; }
            set { _Placements = value; }
        }

        public int PlacementCount => Placements.Count;

        // Human-readable label for combo-box items.
        // Shows position name plus placement count for occupied quadrants.
        public string DisplayLabel {
            // For example, UpperRight with 2 placements gives "Upper Right — 2 option(s)", while
            // an empty quadrant gives just "Upper Right".
            get {
                if (IsOccupied) {
                    return QuadrantPositionExtensions.ToLabel(Position) + " — " + PlacementCount.ToString() + " option(s)";
                } else {
                    return QuadrantPositionExtensions.ToLabel(Position);
                }
            }
        }
    }

    // ════════════════════════════════════════════════════════════════════
    // Quadrant placement — one rule code with its display name, center
    // coordinates, linked scope box ElementId and index.
    // ════════════════════════════════════════════════════════════════════
    public class QuadrantPlacement {
        private string _RuleCode;
        private string _DisplayName;
        private double _CenterX;
        private double _CenterY;
        private Autodesk.Revit.DB.ElementId _ScopeBoxId;
        private int _Index;

        /// <summary>
        /// Strings start empty and the scope box is InvalidElementId. Center and Index are left at
        /// 0.
        /// </summary>
        public QuadrantPlacement() {
            RuleCode = string.Empty;
            DisplayName = string.Empty;
            ScopeBoxId = Autodesk.Revit.DB.ElementId.InvalidElementId;
        }

        public string RuleCode { 
            get { return _RuleCode; }
            set { _RuleCode = value; }
        }

        public string DisplayName { 
            get { return _DisplayName; }
            set { _DisplayName = value; }
        }

        public double CenterX { 
            get { return _CenterX; }
            set { _CenterX = value; }
        }

        public double CenterY { 
            get { return _CenterY; }
            set { _CenterY = value; }
        }

        public Autodesk.Revit.DB.ElementId ScopeBoxId { 
            get { return _ScopeBoxId; }
            set { _ScopeBoxId = value; }
        }

        /// <summary>
        /// Defaults to 0. Nothing here keeps it unique within a quadrant or in step with the
        /// placement's list position.
        /// </summary>
        public int Index { 
            get { return _Index; }
            set { _Index = value; }
        }
    }

    // ════════════════════════════════════════════════════════════════════
    // QuadrantPosition label conversion.
    //
    // Used by VillageQuadrant.DisplayLabel to produce a human-readable
    // combo-box label from the QuadrantPosition enum value.
    // ════════════════════════════════════════════════════════════════════
    public static class QuadrantPositionExtensions {
        public const string UpperRightLabel = "Upper Right";
        public const string UpperLeftLabel = "Upper Left";
        public const string LowerLeftLabel = "Lower Left";
        public const string LowerRightLabel = "Lower Right";

        /// <summary>
        /// Maps the four positions to their fixed labels. Any other value returns the enum's own
        /// text instead of throwing, unlike ChildStackDirectionExtensions.ToVector.
        /// </summary>
        public static string ToLabel(QuadrantPosition position) {
            Logger.LogDebug("QuadrantPositionExtensions.ToLabel");
            switch (position) {
                case QuadrantPosition.UpperRight:
                    return UpperRightLabel;
                case QuadrantPosition.UpperLeft:
                    return UpperLeftLabel;
                case QuadrantPosition.LowerLeft:
                    return LowerLeftLabel;
                case QuadrantPosition.LowerRight:
                    return LowerRightLabel;
                default:
                    return position.ToString();
            }
        }
    }
}
