/*
 * Registers an interior auto-dimension line for editing through a Revit command. It first makes
 * sure two line styles exist, a dash-dot reference style and an offset style. For each one it
 * reads the element id from a project setting, and if the id is missing it creates the style and
 * saves the new id back to that setting. The user then picks an element that passes
 * SelIntDimRefLineFilter. AutoDimTools wraps that element, and the application's edit dialog opens
 * on the result.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;

using GarbeRen.Revit.Models;

using System;

using GarbeRen.Revit.Views;

using Autodesk.Revit.UI.Selection;

namespace GarbeRen.Revit.Commands;

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddEditInteriorAutoDimension : IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
        var revitApp = commandData.Application.Application;
        var doc = commandData.Application.ActiveUIDocument.Document;
        var uiDoc = new UIDocument(doc);
        try
        {
            Logger.LogEvent("Auto Dimension - Int Dimension");

            // Check to ensure Line Styles are present (Add if not)
            var intAutoDimReference = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.IntAutoDimReferenceLineStyleSchema());
            // A null id means the style has not been recorded for this project yet, so it is
            // created and its id stored, and later runs find it through the same setting.
            if (intAutoDimReference is null)
            {
                intAutoDimReference = ProjectTools.CreateLineStyle(doc, "Interior Auto Dimension Line", 2, new Color(255, 0, 255), "Dash dot");
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.IntAutoDimReferenceLineStyleSchema(), intAutoDimReference);
            }

            var intAutoDimOffset = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.IntAutoDimOffsetLineStyleSchema());
            if (intAutoDimOffset is null)
            {
                intAutoDimOffset = ProjectTools.CreateLineStyle(doc, "Interior Auto Dimension Offset Line", 2, new Color(255, 0, 255), "");
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.IntAutoDimOffsetLineStyleSchema(), intAutoDimOffset);
            }

            // Get Detail Line to edit
            var selection = uiDoc.Selection;

            // The filter limits which elements the pick will accept.
            var selFilter = new SelIntDimRefLineFilter();
            Reference selRef;
            try
            {
                selRef = uiDoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, selFilter, "Select Detail Line");
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                // Pressing Escape during the pick raises OperationCanceledException, which ends
                // the command as Cancelled before any dialog opens.
                return Autodesk.Revit.UI.Result.Cancelled;
            }


            var intAutoDimLine = AutoDimTools.GetIntAutoDimLine(doc.GetElement(selRef), true);

            ExtApp.thisApp.ShowEditIntAutoDimLineDialog(commandData.Application, intAutoDimLine);

        }
        catch (Exception ex)
        {
            // Any other error is logged and reported to Revit as Cancelled, and message is left
            // unset.
            Logger.HandleAndLogCriticalException($"Unhandled exception In {nameof(AddEditInteriorAutoDimension)}", ex);
            return Autodesk.Revit.UI.Result.Cancelled;
        }

        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
