/*
 * Deletes the option labels identified by the "TextOptionLabel" string from the active view within
 * a single transaction. It uses no selection and does not check the view type.
 */
#nullable disable
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands;

[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class DeleteTextOptionLabels : IExternalCommand
{
    /// <inheritdoc />
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            // Log Function Call
            Logger.LogEvent("Label - Off Text");

            Document doc = commandData.Application.ActiveUIDocument.Document;

            using (Transaction t = new Transaction(doc, "Delete Text Option Labels"))
            {
                t.Start();
                OptionLabelTools.DeleteOptionLabels(doc, "TextOptionLabel", doc.ActiveView);
                t.Commit();
            }
        }
        catch (Exception ex)
        {
            // Errors are logged without a dialog and reported as Cancelled. Any partial deletion
            // is rolled back because Commit is skipped.
            Logger.HandleAndLogCriticalException(
                $"Unhandled exception in {nameof(DeleteTextOptionLabels)}",
                ex);
            return Result.Cancelled;
        }

        return Result.Succeeded;
    }
}
