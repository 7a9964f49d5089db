/*
 * Revit command that adds exterior opening auto-dimension labels for the selection in the active
 * view, inside one named transaction that shows up as a single undo step. It logs the run first.
 * An exception is logged as critical and ends the command as Cancelled.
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
    public class AddExtOpeningAutoDimLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - On Ext Opening");

                var doc = commandData.Application.ActiveUIDocument.Document;
                var uiDoc = new UIDocument(doc);

                var selection = ProjectTools.GetSelectionFromActiveView(uiDoc);

                // The transaction name is the text the user sees in Revit's undo list for this
                // whole batch of labels.
                using (var transaction = new Transaction(doc, "Add Exterior Opening Auto Dim Labels")) {
                    transaction.Start();

                    // The selection is read before the transaction starts, so the transaction
                    // wraps only the label changes.
                    OptionLabelTools.AddAllExtOpeningAutoDimLabels(doc, selection);

                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddExtOpeningAutoDimLabels)}", ex);
            }

            return Result.Cancelled;
        }   
    }
}
