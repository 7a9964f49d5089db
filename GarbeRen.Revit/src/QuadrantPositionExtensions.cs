using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Logging;
namespace GarbeRen.Revit
{
    //---------------------------------------------------------
    // QuadrantPosition.cs
    //---------------------------------------------------------
    // Display labels for the four quadrant regions on the
    // master sheet grid.
    //---------------------------------------------------------

    public static class QuadrantPositionExtensions
    {
        /// <summary>
        /// These constants are the text shown in the quadrant combo box, and DisplayLabel builds on
        /// them, so any change here also changes that label.
        /// </summary>
        public const string UpperRightLabel = "Upper Right";
        public const string UpperLeftLabel = "Upper Left";
        public const string LowerLeftLabel = "Lower Left";
        public const string LowerRightLabel = "Lower Right";

        /// <summary>
        /// Returns the quadrant's users-facing name (e.g. "Upper Right").
        ///
        /// PARAMETERS: position : The quadrant position enum value.
        ///
        /// RETURNS: The corresponding label string, or the enum's own name
        /// as a fallback for any value this extension does not recognize.
        /// </summary>
        public static string ToLabel(this QuadrantPosition position)
        {
            Logger.LogDebug($"{nameof(QuadrantPositionExtensions)}.{nameof(ToLabel)}", null);

            switch (position)
            {
                case QuadrantPosition.UpperRight: return UpperRightLabel;
                case QuadrantPosition.UpperLeft: return UpperLeftLabel;
                case QuadrantPosition.LowerLeft: return LowerLeftLabel;
                case QuadrantPosition.LowerRight: return LowerRightLabel;
                // An unknown position falls back to its enum name instead of throwing, so the
                // quadrant list can still be displayed.
                default: return position.ToString();
            }
        }
    }
}
