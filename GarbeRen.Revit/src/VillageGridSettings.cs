using System.Diagnostics;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
namespace GarbeRen.Revit
{
    //---------------------------------------------------------
    // VillageGridSettings.cs
    //---------------------------------------------------------
    // Shared sheet-grid settings used by Home,
    // Retarget Model UI, and Regen Settings.
    //---------------------------------------------------------

    public class VillageGridSettings
    {
        /// <summary>
        /// The defaults place the sibling slots 300 feet from the quadrant center on each axis,
        /// with a 10-foot Gap.
        /// </summary>
        public VillageGridSettings()
        {
            // X and Y offsets are separate, so a grid can be made wider than it is tall without
            // affecting the other axis.
            QuadrantOffsetX = 300.0;
            QuadrantOffsetY = 300.0;
            Gap = 10.0;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double _QuadrantOffsetX;

        /// <summary>
        /// Default horizontal live-document offset from a quadrant center to
        /// its R2 sibling slot.
        /// </summary>
        public double QuadrantOffsetX
        {
            get => _QuadrantOffsetX;
            set => _QuadrantOffsetX = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double _QuadrantOffsetY;

        /// <summary>
        /// Default vertical live-document offset from a quadrant center to its
        /// R3 slot.
        /// </summary>
        public double QuadrantOffsetY
        {
            get => _QuadrantOffsetY;
            set => _QuadrantOffsetY = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double _Gap;

        /// <summary>
        /// Retained for the live-document Place-position preview.
        /// </summary>
        public double Gap
        {
            get => _Gap;
            set => _Gap = value;
        }
    }
}
