/*
 * Revit command that adds every kind of option label for the current selection in one undoable
 * step. It logs the run, collects the selection from the active view, loads the project settings
 * from the project's XML, and then calls the shared label tool inside a single transaction. Any
 * exception is logged as critical and the command ends as Cancelled.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Commands {
    /// <summary>
    /// Manual mode means Revit opens no transaction for this command, so the explicit transaction
    /// below is needed before the label tool can change the model.
    /// </summary>
    [TransactionAttribute(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class AddAllOptionLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - On All");

                var doc = commandData.Application.ActiveUIDocument.Document;
                var uiDoc = new UIDocument(doc);

                var selection = ProjectTools.GetSelectionFromActiveView(uiDoc);

                string garbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
                ProjectSettings projectSettings = GarbeRenXml.GetProjectSettings(garbeRenXML);
                
                using (var transaction = new Transaction(doc, "Add All Option Labels")) {
                    // If the label call throws, the using block disposes the started transaction
                    // without a commit, and Revit rolls it back, so no partial labels remain.
                    transaction.Start();
                    OptionLabelTools.AddAllOptionLabels(doc, selection);
                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddAllOptionLabels)}", ex);
            }

            // This line is reached only after the catch block has run; Revit gets Cancelled rather
            // than Failed, and message is left unset.
            return Result.Cancelled;
        }
    }
}
