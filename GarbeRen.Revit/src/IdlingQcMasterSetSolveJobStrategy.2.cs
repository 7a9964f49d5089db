/*
 * Runs a QC master set job while Revit is idle by reusing an IdlingMasterSetSolveJobStrategy for
 * context setup, folder creation and per-file handling. Solved and published output are both
 * redirected into the QC category folder under the project directory. Selected project files are
 * handled one at a time with the note's PDF, FBX and IFC flags, and then the job is completed. Any
 * exception fails the job with its message and is logged.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Logging;
using GarbeRen.Common;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Solves QC Master Set jobs during idle time through the master set strategy
    /// for an Optioned Single Family project.
    /// </summary>
    public class IdlingQcMasterSetSolveJobStrategy : IIdlingSolveJobStrategy
    {
        /// <summary>
        /// Created once in the constructor and used for every step of Execute.
        /// </summary>
        private readonly IdlingMasterSetSolveJobStrategy inner;

        public async Task Execute(UIApplication app, DispatchNote dn, DirectoryInfo diDispatch)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingQcMasterSetSolveJobStrategy), nameof(Execute)), null);

            {
                try
                {
                    SolveContext ctx = inner.InitializeSolveContext(dn);

                    // With a project folder P, both solved and publish output go to P\ followed by
                    // OptionSetsQCCategory.
                    DirectoryInfo diSolved = new DirectoryInfo(ctx.DiProj.FullName + "\\" + GarbeRen.Common.GarbeRenDefaults.OptionSetsQCCategory);
                    DirectoryInfo diPublish = diSolved;
                    DirectoryInfo diRelease = null;
                    DirectoryInfo diFBX = null;
                    // diRelease and diFBX start as null and are set by the inner strategy through
                    // ref.
                    inner.EnsureSolvedDirectoriesExist(diSolved, diPublish, ctx.Ost.Code, ref diRelease, ref diFBX);

                    bool pDF = dn.ExportPDF;
                    bool fBX = dn.ExportFBX;
                    bool iFC = dn.ExportIFC;

                    foreach (RevitProjectFile item in ctx.SelProjectFiles)
                    {
                        // Files are awaited in sequence. An exception from one file skips the
                        // remaining files and fails the whole job.
                        await inner.HandleRevitProjectFile(item, ctx.Ost, ctx.AllProjectFiles, ctx.ExportViews, ctx.DiProj, diRelease, diFBX, ctx.SolveItemsList, ctx.Handler, ctx.OptSels, ctx.Sao, null, pDF, fBX, iFC);
                    }

                    DispatchTools.CompleteJob(dn, diDispatch);
                }
                catch (Exception ex)
                {
                    Exception ex2 = ex;
                    DispatchTools.FailJob(dn, diDispatch, ex2.Message);
                    Logger.LogWarning(ex2);
                    Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
                }
            }
        }

        public IdlingQcMasterSetSolveJobStrategy(Autodesk.Revit.UI.UIApplication uiapp, Autodesk.Revit.DB.Document doc)
        {
            inner = new IdlingMasterSetSolveJobStrategy(uiapp, doc);
        }
    }
}
