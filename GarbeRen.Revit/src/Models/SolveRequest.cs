namespace GarbeRen.Common.Models
{
    /// <summary>
    /// The kind of solve that SolveHandler runs, and the SolveType a solve log keeps. The callers
    /// name it from GarbeRen.Common.Models (ExtApp.OptionDialogsAndProgress spells that namespace out). A solve log stores the
    /// value as its integer, so None, the value of a log not yet given a kind, is 0.
    /// </summary>
    public enum SolveRequest
    {
        None,
        SolveActiveProject,
        PreviewSolve,
        SolveInPlace,
        SolveInPlacePartial,
        ReverseSolve,
        SolveMultipleProjects,
        SolveLot,
        SolveOptionSets,
        SolveMultiFamily,
        EditMultiFamily
    }
}
