/*
 * Revit command that deletes scope box option labels from the active view in a single transaction.
 * It logs the run first, and any exception is logged as critical and ends the command as
 * Cancelled.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands {
    [TransactionAttribute(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class DeleteScopeBoxOptionLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - Off Scope Box");

                var doc = commandData.Application.ActiveUIDocument.Document;

                using (var transaction = new Transaction(doc, "Delete Scope Box Option Labels")) {
                    transaction.Start();

                    // The string key selects scope box labels for the shared delete method, and
                    // only the active view is searched.
                    OptionLabelTools.DeleteOptionLabels(doc, "ScopeBoxOptionLabel", doc.ActiveView);

                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(DeleteScopeBoxOptionLabels)}", ex);
            }

            // A failed run ends here as Cancelled, after the exception has been logged and the
            // transaction has been rolled back.
            return Result.Cancelled;
        }
    }
}
