using System;
using Autodesk.Revit.DB;
using GarbeRen.Logging;

namespace GarbeRen.Revit
{
    //-----------------------------------------------------------
    // StackDirections.cs
    //-----------------------------------------------------------
    // DESCRIPTION:
    // Helpers for ChildStackDirection that map each direction to
    // its displayed label and its translation-vector components.
    //-----------------------------------------------------------

    public static class ChildStackDirectionExtensions
    {
        /// <summary>
        /// These labels are public constants, so UI code that matches on them depends on their
        /// exact text staying the same.
        /// </summary>
        public const string RightLabel = "Right (+X)";
        public const string LeftLabel = "Left (-X)";
        public const string UpLabel = "Up (+Y)";
        public const string DownLabel = "Down (-Y)";

        /// <summary>
        /// Converts a ChildStackDirection + distance into an XYZ vector along
        /// the single axis that direction represents, with no contribution
        /// from the other axis.
        ///
        /// PARAMETERS: direction : The ChildStackDirection enumeration value.
        ///             distance  : The spacing distance, in feet.
        ///
        /// RETURNS: The resulting XYZ vector.
        ///
        /// EXCEPTIONS: ArgumentOutOfRangeException : Thrown if the enumeration
        /// value is not a recognized member, so an unhandled direction can't
        /// silently produce a zero offset.
        /// </summary>
        public static XYZ ToVector(ChildStackDirection direction, double distance)
        {
            Logger.LogDebug($"{nameof(ChildStackDirectionExtensions)}.{nameof(ToVector)}", null);

            // Each case sets exactly one axis, so Left with a distance of 310 gives (-310, 0, 0);
            // Z is always zero, which keeps every offset in plan.
            switch (direction)
            {
                case ChildStackDirection.Right: return new XYZ(distance, 0.0, 0.0);
                case ChildStackDirection.Left: return new XYZ(-distance, 0.0, 0.0);
                case ChildStackDirection.Up: return new XYZ(0.0, distance, 0.0);
                case ChildStackDirection.Down: return new XYZ(0.0, -distance, 0.0);
                // Throwing here, instead of returning a zero vector, stops an unknown enum value
                // from stacking every box on top of the one before it.
                default:
                {
                    string message = $"Unrecognized {nameof(ChildStackDirection)} (raw value {(int)direction}); refusing to compute a placement offset.";
                    Logger.LogWarning($"{nameof(ChildStackDirectionExtensions)}.{nameof(ToVector)}: {message}");
                    throw new ArgumentOutOfRangeException(nameof(direction), direction, message);
                }
            }
        }

        /// <summary>
        /// Returns the display string for a ChildStackDirection, suitable for
        /// logging and any user-facing label.
        ///
        /// PARAMETERS: direction : The ChildStackDirection enumeration value.
        ///
        /// RETURNS: The corresponding label string.
        /// </summary>
        public static string ToLabel(this ChildStackDirection direction)
        {
            Logger.LogDebug($"{nameof(ChildStackDirectionExtensions)}.{nameof(ToLabel)}", null);

            // Unlike ToVector, this never throws; an unknown value falls back to its enum name, so
            // logging stays safe even with a bad direction.
            switch (direction)
            {
                case ChildStackDirection.Right: return RightLabel;
                case ChildStackDirection.Left: return LeftLabel;
                case ChildStackDirection.Up: return UpLabel;
                case ChildStackDirection.Down: return DownLabel;
                default: return direction.ToString();
            }
        }
    }
}
