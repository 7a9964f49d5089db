/*
 * Revit command that adds scope box option labels to the selection in the active view, inside one
 * transaction that forms a single undo step. It logs the run, and any exception is logged as
 * critical and ends the command as Cancelled.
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
    public class AddScopeBoxOptionLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - On Scope Box");

                var doc = commandData.Application.ActiveUIDocument.Document;
                var uiDoc = new UIDocument(doc);

                // The selection is collected before the transaction opens, so reading it makes no
                // change to the model.
                var selection = ProjectTools.GetSelectionFromActiveView(uiDoc);

                using (var transaction = new Transaction(doc, "Add Scope Box Option Labels")) {
                    transaction.Start();

                    // Because of the manual transaction mode, this call must run between Start and
                    // Commit or the model change would be refused.
                    OptionLabelTools.AddAllScopeBoxOptionLabels(doc, selection);

                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddScopeBoxOptionLabels)}", ex);
            }

            return Result.Cancelled;
        }
    }
}
