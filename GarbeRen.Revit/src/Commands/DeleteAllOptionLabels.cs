/*
 * Revit command that removes option labels of every kind from the active view inside one
 * transaction. It logs the run first, and any exception is logged as critical and ends the command
 * as Cancelled.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands {
    [TransactionAttribute(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class DeleteAllOptionLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - Off All");
                // Unlike the add commands, no selection is read; the whole active view is handed
                // to the delete call below.
                var doc = commandData.Application.ActiveUIDocument.Document;

                using (var transaction = new Transaction(doc, "Delete All Option Labels")) {
                    transaction.Start();

                    // Only labels in the active view are targeted, so labels in other views stay
                    // in place.
                    OptionLabelTools.DeleteAllOptionLabels(doc, doc.ActiveView);

                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(DeleteAllOptionLabels)}", ex);
            }

            return Result.Cancelled;
        }
    }
}
