/*
 * Adds transform option labels to the elements that ProjectTools.GetSelectionFromActiveView
 * returns for the active view. That selection goes, with the flag false, to
 * OptionLabelTools.AddAllTransformOptionLabels inside a single transaction.
 */
#nullable disable
using System;
using System.Collections.Generic;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands;

[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class AddTransformOptionLabels : IExternalCommand
{
    /// <inheritdoc />
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            // Log Function Call
            Logger.LogEvent("Label - On Transform");

            Document doc = commandData.Application.ActiveUIDocument.Document;
            UIDocument uiDoc = new UIDocument(doc);

            List<Element> selection = ProjectTools.GetSelectionFromActiveView(uiDoc);

            using (Transaction t = new Transaction(doc, "Add Property Option Labels"))
            {
                t.Start();
                OptionLabelTools.AddAllTransformOptionLabels(doc, selection, false);
                t.Commit();
            }
        }
        catch (Exception ex)
        {
            // Errors are logged without a dialog, and the command reports Cancelled instead of
            // Failed; changes made before the throw are rolled back because Commit is never
            // reached.
            Logger.HandleAndLogCriticalException(
                $"Unhandled exception in {nameof(AddTransformOptionLabels)}",
                ex);
            return Result.Cancelled;
        }

        return Result.Succeeded;
    }
}
