/*
 * Runs one pass of the Revit dispatch server when its external event fires. A chain of
 * IdleSolveGuard checks can end the pass early. Otherwise the server's authorization flag and
 * last-updated stamp are refreshed, inactive servers are cleared from the dispatch queue folder,
 * and the next dispatch note for Revit is taken. The note's job type picks a strategy object that
 * does the work against the active document, and the server panel's IsProcessing flag is set while
 * it runs. An exception during the job marks the note as failed in the queue and is logged, not
 * rethrown.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public class IdleSolveHandler : IExternalEventHandler
{
    /// <summary>
    /// Held as object and read only through late binding for its IsTokenActive property, so that
    /// member is resolved at run time.
    /// </summary>
    private object _tokenHandler;

    /// <summary>
    /// The token handler is created once per handler instance, with a null argument, and reused on
    /// every pass.
    /// </summary>
    public IdleSolveHandler() => _tokenHandler = new AutoDesk_Platform_Services.TokenHandler(null);

    /// <summary>
    /// Revit calls this through ExternalEvent. Because it is async void, only the code before the
    /// first incomplete await runs inside that call. If the strategy's task has not finished, the
    /// rest of the method and the catch block below run after Execute has returned to Revit.
    /// </summary>
    public async void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(IdleSolveHandler)}");

        if (IdleSolveGuard.IsNoActiveDocumentAndAutoStartRemote(app))
        {
            return;
        }

        // uiapp and doc stay null when there is no active UI document. They are passed on
        // unchanged to the strategies that take them.
        var uiapp = app.ActiveUIDocument?.Application;
        var uidoc = app.ActiveUIDocument;
        Document doc = uidoc?.Document;

        // A missing ActiveUIDocument (the last project closed while the server runs without
        // auto-start) passes the first guard; this one stops the server then.
        if (IdleSolveGuard.IsNoDocumentPath(app))
        {
            return;
        }

        if (IdleSolveGuard.IsNoServer())
        {
            return;
        }

        // The queue folder path comes from app settings. DirectoryInfo does not require the folder
        // to exist; IsInvalidDispatchDirectory checks it further down.
        DirectoryInfo dispatchQueueDir = new(SettingTools.GetAppSetting(nameof(GarbeRenConstants.DispatchQueueFolder)));
        GlobalPriority globalPriority;
        try
        {
            // A non-numeric setting throws here and falls back to no priority rather than
            // aborting the pass.
            globalPriority = (GlobalPriority)Conversions.ToInteger(
                SettingTools.GetAppSetting(nameof(GarbeRenConstants.GlobalPriority)));
        }
        catch (Exception ex)
        {
            Exception e = ex;
            globalPriority = GlobalPriority.No_priority;
        }

        if (IdleSolveGuard.IsInvalidDispatchDirectory(dispatchQueueDir))
        {
            return;
        }

        // IsTokenActive is read by late binding and converted to a bool. The server is marked
        // authorized when it is true and unauthorized otherwise.
        if (!Conversions.ToBoolean(RuntimeHelpers.GetObjectValue(NewLateBinding.LateGet(_tokenHandler, null, "IsTokenActive", new object[0], null, null, null))))
            ExtApp.thisApp.Server.UpdateIsAuthorized(false);
        else
        {
            ExtApp.thisApp.Server.UpdateIsAuthorized(true);
        }

        ExtApp.thisApp.Server.UpdateLastUpdated();

        GarbeRen.Common.Models.Server.DeleteInactiveServers(dispatchQueueDir, 1);
        // The note is chosen for a Revit server using the global priority parsed above. A null
        // result ends the pass at the next guard.
        DispatchNote? nextDispatchNote = DispatchTools.GetNextDispatchNote(ServerType.Revit, dispatchQueueDir, globalPriority);

        if (IdleSolveGuard.IsNoDispatchNote(nextDispatchNote))
        {
            return;
        }

        // The session dispatch folder is fetched here because IsDispatchJobFailed inspects it
        // below.
        DirectoryInfo dispatchDir = DispatchTools.GetServerSessionDispatchDir(dispatchQueueDir, true);
        if (IdleSolveGuard.IsAuthorizationBlocked(nextDispatchNote, dispatchQueueDir))
        {
            return;
        }

        try
        {
            // check for errors to avoid infinite loop
            if (IdleSolveGuard.IsDispatchJobFailed(nextDispatchNote, dispatchDir))
            {
                return;
            }

            // IsProcessing is set only once the job is about to run. Both the success path and the
            // catch block clear it again.
            ExtApp.thisApp.ServerPanel.IsProcessing = true;
            ExtApp.thisApp.ServerPanel.Focus();

            // ==================================================================
            //                      SELECT JOB TYPE
            //
            // For new job types, implement a new IIdlingSolveJobStrategy class
            // and wire it up in this switch statement.
            // ==================================================================

            Logger.LogInfo($"{nameof(IdleSolveHandler)}.{nextDispatchNote.JobType}");

            // Strategy creation sits inside the try, so an unsupported job type also fails the
            // note through FailJob.
            IIdlingSolveJobStrategy strategy = GetSolveJobStrategy(nextDispatchNote, uiapp, doc);
            await strategy.Execute(app, nextDispatchNote, dispatchQueueDir);

            ExtApp.thisApp.ServerPanel.IsProcessing = false;
        }
        catch (Exception ex)
        {
            Exception e = ex;

            // Records the exception message against the failing note in the queue folder.
            DispatchTools.FailJob(nextDispatchNote, dispatchQueueDir, e.Message);

            ExtApp.thisApp.ServerPanel.IsProcessing = false;

            Logger.LogCritical($"Error in {nameof(IdleSolveHandler)}.{nameof(Execute)}", e);
        }
    }

    // ==================================================================
    // Creates the appropriate IIdlingSolveJobStrategy for a given
    // dispatch note's job type. To support a new job type, add a case
    // here and implement the corresponding strategy class.
    // ==================================================================
    private IIdlingSolveJobStrategy GetSolveJobStrategy(DispatchNote dn, UIApplication uiapp, Document doc)
    {
        Logger.LogDebug($"{nameof(IdleSolveHandler)}.{nameof(GetSolveJobStrategy)}");
        // Lot gets a strategy with no document context. MasterSet, QcMasterSet and Multifamily get
        // the UI application and document, either of which may be null. Any other type throws
        // NotSupportedException.
        return dn.JobType switch
        {
            JobType.Lot => new IdlingLotSolveJobStrategy(),
            JobType.MasterSet => new IdlingMasterSetSolveJobStrategy(uiapp, doc),
            JobType.QcMasterSet => new IdlingQcMasterSetSolveJobStrategy(uiapp, doc),
            JobType.Multifamily => new IdlingMultifamilySolveJobStrategy(uiapp, doc),
            _ => throw new NotSupportedException($"JobType {dn.JobType} is not supported.")
        };
    }

    public string GetName() => null;
}
