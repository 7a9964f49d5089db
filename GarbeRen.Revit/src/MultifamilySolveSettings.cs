/*
 * Holds one flag, shared through a static instance, that records whether multifamily solving uses
 * metric units.
 */
namespace GarbeRen.Revit
{
    public class MultifamilySolveSettings
    {
        /// <summary>
        /// Starts false, so imperial units apply until a caller sets the flag.
        /// </summary>
        public MultifamilySolveSettings() => IsMetricUnitForMultifamilySolve = false;
        /// <summary>
        /// The public constructor still allows separate instances that Instance never returns.
        /// </summary>
        private static MultifamilySolveSettings _instance = new MultifamilySolveSettings();

        public static MultifamilySolveSettings Instance
        {
            get
            {
                return _instance;
            }
        }

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private bool _IsMetricUnitForMultifamilySolve;
        public bool IsMetricUnitForMultifamilySolve
        {
            get => _IsMetricUnitForMultifamilySolve;
            set => _IsMetricUnitForMultifamilySolve = value;
        }
    }
}
