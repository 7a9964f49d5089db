/*
 * Revit command that deletes transform option labels from the active view inside one undoable
 * transaction. It logs the run, and any exception is logged as critical and ends the command as
 * Cancelled.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands {
    [TransactionAttribute(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class DeleteTransformOptionLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - Off Transform");

                var doc = commandData.Application.ActiveUIDocument.Document;

                using (var transaction = new Transaction(doc, "Delete Transform Option Labels")) {
                    transaction.Start();

                    // The string key selects transform labels for the shared delete method, and
                    // doc.ActiveView limits the deletion to the current view.
                    OptionLabelTools.DeleteOptionLabels(doc, "TransformOptionLabel", doc.ActiveView);

                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(DeleteTransformOptionLabels)}", ex);
            }

            // This line is reached only through the catch block, so Revit never sees Succeeded for
            // a run that threw.
            return Result.Cancelled;
        }
    }
}
