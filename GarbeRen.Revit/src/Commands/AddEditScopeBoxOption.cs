/*
 * Revit command that opens the scope box option dialog through the running application instance.
 * It logs the run, and any exception is logged as critical and ends the command as Cancelled.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands {
    [TransactionAttribute(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class AddEditScopeBoxOption : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Option - Scope Box");

                // The command starts no transaction itself, so it reports Succeeded as soon as
                // this call returns without throwing.
                ExtApp.thisApp.ShowScopeBoxOptDialog(commandData.Application);

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddEditScopeBoxOption)}", ex);
            }

            return Result.Cancelled;
        }
    }
}
