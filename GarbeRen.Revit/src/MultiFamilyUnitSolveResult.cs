/*
 * Holds three independent boolean flags, each false until set, for reporting the outcome of one
 * unit's solve.
 */
namespace GarbeRen.Revit;

internal class MultiFamilyUnitSolveResult
{
    public MultiFamilyUnitSolveResult()
    {

    }

    public bool Skipped { get; set; }

    public bool AbortSolve { get; set; }

    public bool SaveAsCloudModel { get; set; }
}
