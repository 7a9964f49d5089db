/*
 * Holds three settable boolean flags describing how a solve ended; each stays false until it is
 * set.
 */
namespace GarbeRen.Revit
{
    internal class MultiFamilyUnitSolveResult
    {
        // Conditions related to solve
        public bool Skipped { get; set; }
        public bool AbortSolve { get; set; }
        public bool SaveAsCloudModel { get; set; }
    }
}
