/*
 * Solves a lot for a dispatch note and then hands the job's solved-category path to ProcessStart.
 */
using System.Threading.Tasks;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit
{
    public class SolveLotStrategy : ISolveStrategy
    {
        // ── Public Entry Point ──────────────────────────────────────
        public async Task Execute(UIApplication app, DispatchNote dn, SolveMultipleProjectsProgress solveMulProjectPrg)
        {
            await SolveTools.SolveLot(app, dn, false, solveMulProjectPrg, null);
            // This runs only after the awaited solve completes; the path is the job directory's
            // full name and the solved-category name joined with a backslash.
            BackwardCompatibleFactory.ProcessStart(dn.JobDirectory.FullName + @"\" + GarbeRenDefaults.SolvedCategory);

        }
    }
}
