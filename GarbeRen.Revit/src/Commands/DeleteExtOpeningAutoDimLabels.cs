/*
 * Revit command that deletes exterior opening auto-dimension labels in the active view inside one
 * undoable transaction. It logs the run, and any exception is logged as critical and ends the
 * command as Cancelled.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands {
    [TransactionAttribute(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class DeleteExtOpeningAutoDimLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - Off Ext Opening");

                var doc = commandData.Application.ActiveUIDocument.Document;

                using (var transaction = new Transaction(doc, "Delete Exterior Opening Auto Dim Labels")) {
                    transaction.Start();

                    // The string key picks which label kind the shared delete method removes, and
                    // doc.ActiveView limits the deletion to the current view.
                    OptionLabelTools.DeleteOptionLabels(doc, "ExtOpeningAutoDimLabel", doc.ActiveView);

                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(DeleteExtOpeningAutoDimLabels)}", ex);
            }

            // This line is reached only through the catch block, after the transaction has been
            // rolled back by disposal.
            return Result.Cancelled;
        }
    }
}
