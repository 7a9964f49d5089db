/*
 * Deletes the option labels identified by the "PropertyOptionLabel" string from the active view,
 * inside one transaction. No selection is read and the view type is not checked first.
 */
#nullable disable
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands;

[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class DeletePropertyOptionLabels : IExternalCommand
{
    /// <inheritdoc />
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            // Log Function Call
            Logger.LogEvent("Label - Off Property");

            Document doc = commandData.Application.ActiveUIDocument.Document;

            using (Transaction t = new Transaction(doc, "Delete Property Option Labels"))
            {
                t.Start();
                OptionLabelTools.DeleteOptionLabels(doc, "PropertyOptionLabel", doc.ActiveView);
                t.Commit();
            }
        }
        catch (Exception ex)
        {
            // On any exception the error is logged only and the command returns Cancelled. The
            // uncommitted transaction is discarded on dispose.
            Logger.HandleAndLogCriticalException(
                $"Unhandled exception in {nameof(DeletePropertyOptionLabels)}",
                ex);
            return Result.Cancelled;
        }

        return Result.Succeeded;
    }
}
