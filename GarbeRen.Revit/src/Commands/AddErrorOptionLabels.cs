/*
 * Revit command that adds option labels with the error flag set, and otherwise follows the
 * all-labels command step for step. It logs the run, takes the selection from the active view,
 * loads the project settings from the project's XML, and runs the label tool inside one
 * transaction. Exceptions are logged as critical and end the command as Cancelled.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Commands {
    /// <summary>
    /// Manual transaction mode leaves it to this command to start and commit its own transaction
    /// around every model change.
    /// </summary>
    [TransactionAttribute(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class AddErrorOptionLabels : IExternalCommand {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) {
            try {
                Logger.LogEvent("Label - On Errors");

                var doc = commandData.Application.ActiveUIDocument.Document;
                var uiDoc = new UIDocument(doc);

                var selection = ProjectTools.GetSelectionFromActiveView(uiDoc);

                string garbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
                ProjectSettings projectSettings = GarbeRenXml.GetProjectSettings(garbeRenXML);
                
                using (var transaction = new Transaction(doc, "Add Error Option Labels")) {
                    transaction.Start();
                    // The trailing true is the only difference from the all-labels command, which
                    // calls the same method without this argument.
                    OptionLabelTools.AddAllOptionLabels(doc, selection, true);
                    transaction.Commit();
                }

                return Result.Succeeded;
            } catch (Exception ex) {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddErrorOptionLabels)}", ex);
            }

            // This line is reached only after an exception has been logged, so a run that fails
            // partway never reports success to Revit.
            return Result.Cancelled;
        }
    }
}
