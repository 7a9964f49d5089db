/*
 * Runs a QC master set solve by reusing a wrapped IdlingMasterSetSolveJobStrategy. It builds that
 * strategy's solve context, aims it at the QC option-set folder under the project directory, and
 * makes sure the output folders exist. It then solves each selected project file in turn, awaiting
 * each one before starting the next, and completes the job. Any exception fails the job with its
 * message and is logged.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit;

/// <summary>
/// Runs a QC master set solve on the already open Revit document,
/// reusing <see cref="IdlingMasterSetSolveJobStrategy"/>.
/// </summary>
public class IdlingQcMasterSetSolveJobStrategy : IIdlingSolveJobStrategy
{
    private readonly IdlingMasterSetSolveJobStrategy inner;

    public IdlingQcMasterSetSolveJobStrategy(UIApplication uiapp, Document doc)
    {
        inner = new IdlingMasterSetSolveJobStrategy(uiapp, doc);
    }

    public async Task Execute(UIApplication app, GarbeRen.Common.Models.DispatchNote dn, System.IO.DirectoryInfo diDispatch)
    {
        Logger.LogDebug($"{nameof(IdlingQcMasterSetSolveJobStrategy)}.{nameof(Execute)}");

        try
        {
            var ctx = inner.InitializeSolveContext(dn);
            var diMasterSet = new System.IO.DirectoryInfo(ctx.DiProj.FullName + "\\" + GarbeRen.Common.GarbeRenDefaults.OptionSetsQCCategory);
            // The solved folder is the same as the source QC folder, so results are written next
            // to the QC sets.
            var diSolvedMasterSet = diMasterSet;
            System.IO.DirectoryInfo diAssembledOutputFolder = null;
            System.IO.DirectoryInfo diAssembledConnectOutputFolder = null;
            // Both output folders start as null and are filled in through ref by the inner
            // strategy before any file is handled.
            inner.EnsureSolvedDirectoriesExist(diMasterSet, diSolvedMasterSet, ctx.Ost.Code, ref diAssembledOutputFolder, ref diAssembledConnectOutputFolder);

            bool exportPDF = dn.ExportPDF;
            bool exportFBX = dn.ExportFBX;
            bool exportIFC = dn.ExportIFC;

            foreach (var projFile in ctx.SelProjectFiles)
            {
                // Every file reuses the same context objects and export flags taken from the
                // dispatch note.
                await inner.HandleRevitProjectFile(projFile, ctx.Ost, ctx.AllProjectFiles, ctx.ExportViews, ctx.DiProj, diAssembledOutputFolder, diAssembledConnectOutputFolder, ctx.SolveItemsList, ctx.Handler, ctx.OptSels, ctx.Sao, null, exportPDF, exportFBX, exportIFC);
            }

            GarbeRen.Common.DispatchTools.CompleteJob(dn, diDispatch);
        }
        catch (Exception ex)
        {
            GarbeRen.Common.DispatchTools.FailJob(dn, diDispatch, ex.Message);
            Logger.LogWarning(ex);
        }
    }
}
