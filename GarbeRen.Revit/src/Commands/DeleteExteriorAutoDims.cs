/*
 * Removes exterior auto dimensions from the active plan view and reports how many were removed.
 * The view type is checked first, then the AutoDim family check, then
 * AutoDimTools.GetExtAutoDimInstances gathers the markers. That same list goes to
 * RemoveExtAutoDimsFromView in one transaction.
 */
#nullable disable
using System;
using System.Collections.Generic;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands;

/// <summary>
/// Removes the exterior auto dimensions from the active plan view and restores the
/// AutoDim(GarbeRen) markers found there.
/// </summary>
[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class DeleteExteriorAutoDims : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("AutoDim - Delete Exterior");

            Document doc = commandData.Application.ActiveUIDocument.Document;

            // This test comes before the family check, the reverse of the add command, so a
            // non-plan view never reaches the family prompt.
            if (doc.ActiveView is not ViewPlan planView)
            {
                TaskDialog.Show(
                    "Delete Exterior Auto Dimensions",
                    "Active view is not a plan view.");
                return Result.Succeeded;
            }

            if (!AutoDimTools.EnsureAutoDimFamilyCurrentOrPrompt(doc, planView))
                return Result.Cancelled;

            // Collect all annotation instances in the current view
            List<FamilyInstance> instances = AutoDimTools.GetExtAutoDimInstances(doc, planView);

            // With no markers the command ends here without opening a transaction.
            if (instances.Count == 0)
            {
                TaskDialog.Show(
                    "Delete Exterior Auto Dimensions",
                    "No AutoDim(GarbeRen) instances found in the active view.");
                return Result.Succeeded;
            }

            int dimsDeleted;

            using (Transaction t = new Transaction(doc, "Delete Exterior Auto Dimensions"))
            {
                t.Start();
                dimsDeleted = AutoDimTools.RemoveExtAutoDimsFromView(doc, planView, instances);
                t.Commit();
            }

            // The restored figure is the size of the collected list, while the dimension figure
            // comes from the removal call. For example, 4 markers and 12 returned dimensions
            // report "12 dimensions deleted" and "4 annotation families restored".
            int instancesDeleted = instances.Count;

            TaskDialog.Show(
                "Delete Exterior Auto Dimensions",
                "Exterior auto dimensions REMOVED.\r\n" + dimsDeleted + " dimensions deleted.\r\n"
                + instancesDeleted + " annotation families restored.");

            return Result.Succeeded;
        }
        catch (Exception ex)
        {
            // Logs the error, shows the full exception text and returns Failed; the rollback on
            // dispose undoes any partial removal.
            Logger.HandleAndLogCriticalException(
                $"Unhandled exception in {nameof(DeleteExteriorAutoDims)}",
                ex);
            TaskDialog.Show("Delete Exterior Auto Dimensions Error", ex.ToString());
            return Result.Failed;
        }
    }
}
