using GarbeRen.Common.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit
{
    /// <summary>
    /// A solve that SolveHandler hands to a separate class (the lot solve) together with the
    /// progress window it reports to.
    /// </summary>
    public interface ISolveStrategy
    {
        Task Execute(UIApplication app, DispatchNote dn, SolveMultipleProjectsProgress solveMulProjectPrg);
    }
}
