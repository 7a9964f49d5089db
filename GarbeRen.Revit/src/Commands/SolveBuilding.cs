/*
 * Opens the SolveBuilding window from the Views namespace as a dialog. The command returns
 * Succeeded once the window closes, or Cancelled after logging if an exception escapes.
 */
using System;

using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit.Commands;

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class SolveBuilding : IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            var uiApp = commandData.Application;
            var revitApp = commandData.Application.Application;
            var doc = commandData.Application.ActiveUIDocument.Document;

            var uiSolveBuilding = new GarbeRen.Revit.Views.SolveBuilding();
            // ShowDialog blocks until the user closes the window.
            uiSolveBuilding.ShowDialog();   
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception In {nameof(SolveBuilding)}", ex);
            return Autodesk.Revit.UI.Result.Cancelled;
        }

        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
