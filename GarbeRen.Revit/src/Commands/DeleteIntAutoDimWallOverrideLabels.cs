/*
 * Revit command that deletes interior auto-dimension wall override labels from the active view
 * inside one undoable transaction. It logs the run, and any exception is logged as critical and
 * ends the command as Cancelled.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands {
    [TransactionAttribute(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class DeleteIntAutoDimWallOverrideLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - Off Int Wall Override");

                var doc = commandData.Application.ActiveUIDocument.Document;

                using (var transaction = new Transaction(doc, "Delete Interior Auto Dimension Wall Override Labels")) {
                    transaction.Start();

                    // The key string names the label kind to delete, and doc.ActiveView limits the
                    // deletion to the view on screen, so other views keep their labels.
                    OptionLabelTools.DeleteOptionLabels(doc, "IntAutoDimWallOverrideLabel", doc.ActiveView);

                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(DeleteIntAutoDimWallOverrideLabels)}", ex);
            }

            // This line is reached only from the catch path; an exception inside the transaction
            // leaves it uncommitted, so Revit rolls it back.
            return Result.Cancelled;
        }
    }
}
