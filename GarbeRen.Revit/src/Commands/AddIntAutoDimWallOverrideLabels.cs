/*
 * Revit command that adds interior auto-dimension wall override labels to the active view's
 * selection, inside a single undoable transaction. It logs the run, and any exception is logged as
 * critical and ends the command as Cancelled. Only the label tool call and the texts differ from
 * the other add-label commands.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Commands {
    [TransactionAttribute(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class AddIntAutoDimWallOverrideLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - On Int Wall Override");

                var doc = commandData.Application.ActiveUIDocument.Document;
                var uiDoc = new UIDocument(doc);

                var selection = ProjectTools.GetSelectionFromActiveView(uiDoc);

                using (var transaction = new Transaction(doc, "Add Interior Auto Dimension Wall Override Labels")) {
                    transaction.Start();

                    // The commit that follows runs only if this call returns normally; an
                    // exception skips it, and the using block rolls the transaction back.
                    OptionLabelTools.AddAllIntAutoDimWallOverrideLabels(doc, selection);

                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddIntAutoDimWallOverrideLabels)}", ex);
            }

            // Cancelled is returned only from the catch path; the message parameter is never
            // filled in.
            return Result.Cancelled;
        }
    }
}
