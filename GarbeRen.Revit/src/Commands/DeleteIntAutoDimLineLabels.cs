/*
 * Revit command that deletes interior auto-dimension line labels from the active view inside a
 * single transaction. It logs the run first, and any exception is logged as critical and ends the
 * command as Cancelled.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands {
    [TransactionAttribute(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class DeleteIntAutoDimLineLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - Off Int Dimension");

                var doc = commandData.Application.ActiveUIDocument.Document;

                using (var transaction = new Transaction(doc, "Delete Interior Auto Dimension Line Labels")) {
                    transaction.Start();
                    
                    // The string key tells the shared delete method which label kind to remove;
                    // labels of other kinds and labels in other views are not passed to it.
                    OptionLabelTools.DeleteOptionLabels(doc, "IntAutoDimLineLabels", doc.ActiveView);
                    
                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(DeleteIntAutoDimLineLabels)}", ex);
            }

            // Cancelled is returned only after a logged exception, and message stays unset for
            // Revit.
            return Result.Cancelled;
        }
    }
}
