/*
 * Adds exterior dimensions to the active plan view after checking the AutoDim(GarbeRen) annotation
 * markers placed in it. The markers are collected twice from the view: once for those whose Show
 * parameter is missing or non-zero, and once for those with Show at 0. The checks run in a fixed
 * order: the family check, then whether any marker exists, then whether any marker is at 0, then
 * whether the view is a plan. A non-plan view with no markers therefore gets the "not found"
 * message. Only after every check passes does one transaction hand the plan view to
 * AutoDimTools.AddExtAutoDimsToView.
 */
#nullable disable
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands;

/// <summary>
/// Adds exterior dimensions to the active plan view, driven by the AutoDim(GarbeRen) markers placed
/// in it. Markers with Show at 0 stop the run, so dimensions are not added twice.
/// </summary>
[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class AddExteriorAutoDims : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("AutoDim - Add Exterior");

            UIDocument uidoc = commandData.Application.ActiveUIDocument;
            Document doc = uidoc.Document;
            View view = doc.ActiveView;

            // The family check gets the plain View because it runs before the ViewPlan test; a
            // false result ends the command as Cancelled before any marker is collected.
            if (!AutoDimTools.EnsureAutoDimFamilyCurrentOrPrompt(doc, view))
                return Result.Cancelled;

            // Collect all annotation instances in the current view
            IEnumerable<FamilyInstance> instances =
                    from fi in new FilteredElementCollector(doc, view.Id)
                                .OfCategory(BuiltInCategory.OST_GenericAnnotation)
                                .OfClass(typeof(FamilyInstance))
                                .Cast<FamilyInstance>()
                    where fi.Symbol.Family.Name == "AutoDim(GarbeRen)"
                    let showParam = fi.LookupParameter("Show")
                    where showParam == null || showParam.AsInteger() != 0
                    select fi;

            // Freeze to stable list to avoid lazy re-evaluation warnings
            List<FamilyInstance> autodimInstances = instances.ToList();

            // This query is the exact complement of the first: Show exists and equals 0. A marker
            // with no Show parameter always falls in the first list. For example, markers with
            // Show 1, missing and 0 give two shown markers and one at 0, and the run stops below.
            instances =
                    from fi in new FilteredElementCollector(doc, view.Id)
                                .OfCategory(BuiltInCategory.OST_GenericAnnotation)
                                .OfClass(typeof(FamilyInstance))
                                .Cast<FamilyInstance>()
                    where fi.Symbol.Family.Name == "AutoDim(GarbeRen)"
                    let showParam = fi.LookupParameter("Show")
                    where showParam != null && showParam.AsInteger() == 0
                    select fi;

            List<FamilyInstance> removedAutodimInstances = instances.ToList();

            // The total is zero only when the view holds no marker of this family at all, shown or
            // not.
            int count = autodimInstances.Count + removedAutodimInstances.Count;

            if (count == 0)
            {
                TaskDialog.Show(
                    "Add Exterior Auto Dimensions",
                    "No AutoDim(GarbeRen) instances found in the active view.");
                return Result.Succeeded;
            }

            // A single marker at 0 blocks the run, even when other markers in the view are still
            // shown.
            if (removedAutodimInstances.Count > 0)
            {
                TaskDialog.Show(
                    "Add Exterior Auto Dimensions",
                    "Exterior dimensions have already been added to the active view.");
                return Result.Succeeded;
            }

            // Ensure we're on a ViewPlan; AutoDim API expects a plan view
            if (view is not ViewPlan planView)
            {
                TaskDialog.Show(
                    "Add Exterior Auto Dimensions",
                    "Active view is not a plan view; cannot create exterior auto-dimensions.");
                return Result.Succeeded;
            }

            // If AddExtAutoDimsToView throws, Commit is skipped and disposing the started
            // transaction rolls its changes back before the catch runs.
            using (Transaction t = new Transaction(doc, "Add Exterior Auto Dimensions"))
            {
                t.Start();

                AutoDimTools.AddExtAutoDimsToView(doc, planView);

                t.Commit();
            }

            return Result.Succeeded;
        }
        catch (Exception ex)
        {
            // The full exception text is shown to the user and the command returns Failed; the
            // message out parameter is left unchanged.
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddExteriorAutoDims)}", ex);
            TaskDialog.Show("Add Exterior Auto Dimensions Error", ex.ToString());
            return Result.Failed;
        }
    }
}
