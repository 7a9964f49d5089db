/*
 * Implements a solve strategy that awaits SolveTools.SolveLot for the dispatch note, then passes
 * the job directory's solved-category path to BackwardCompatibleFactory.ProcessStart.
 */
using Autodesk.Revit.UI;

using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Views;
using System;
using System.Threading.Tasks;

namespace GarbeRen.Revit
{
    public class SolveLotStrategy : ISolveStrategy
    {
        public async Task Execute(UIApplication app, DispatchNote dn, SolveMultipleProjectsProgress solveMulProjectPrg)
        {
            await SolveTools.SolveLot(app, dn, false, solveMulProjectPrg, null);
            // Runs only after the awaited solve completes; the path joins the job directory and
            // SolvedCategory with a backslash.
            BackwardCompatibleFactory.ProcessStart(dn.JobDirectory.FullName + @"\" + GarbeRenDefaults.SolvedCategory);
        }
    }
}
