/*
 * Revit command that adds interior auto-dimension line labels to the selection taken from the
 * active view. It wraps the change in one transaction so that it undoes as a single step. The run
 * is logged, and any exception is logged as critical and ends the command as Cancelled.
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
    public class AddIntAutoDimLineLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - On Int Dimension");

                var doc = commandData.Application.ActiveUIDocument.Document;
                var uiDoc = new UIDocument(doc);

                var selection = ProjectTools.GetSelectionFromActiveView(uiDoc);

                // A failure inside this block disposes the transaction without a commit, and Revit
                // rolls back any labels already placed.
                using (var transaction = new Transaction(doc, "Add Interior Auto Dimension Line Labels")) {
                    transaction.Start();
                    
                    // The selection gathered outside the transaction is handed over unchanged;
                    // this command does no filtering of its own.
                    OptionLabelTools.AddAllIntAutoDimLineLabels(doc, selection);
                    
                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddIntAutoDimLineLabels)}", ex);
            }

            return Result.Cancelled;
        }
    }
}
