namespace GarbeRen.Revit
{
    /// <summary>
    /// The shared gate of the ribbon's availability classes, and the solve-in-place state.
    /// </summary>
    public static class GarbeRenAvailable
    {
        /// <summary>True while a solve-in-place preview holds the active model.</summary>
        public static bool IsSIP = false;

        /// <summary>The kind of preview running while IsSIP is set, shown on the restore bar.</summary>
        public static string IsSIPMode = "";

        /// <summary>
        /// Whether GarbeRen's commands may run at all: only once the add-in has started and its
        /// QLM licence was found valid. No document, view or running task is checked here.
        /// </summary>
        public static bool IsAvailable(UIApplication ui)
        {
            return ExtApp.thisApp != null && ExtApp.thisApp.QlmValid;
        }

        /// <summary>
        /// Whether a solve may start on the active model: a document is open and no
        /// solve-in-place preview holds it (that preview is reversed first).
        /// </summary>
        public static bool IsSolvedInPlace(UIApplication ui)
        {
            return ui?.ActiveUIDocument != null && !IsSIP;
        }
    }
}
