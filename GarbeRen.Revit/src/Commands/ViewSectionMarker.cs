/*
 * Logs use of the section/elevation marker tool. It asks the shared ExtApp.thisApp to show the
 * marker dialog only when none is recorded there yet. In every other case the command does nothing
 * more and still returns Succeeded.
 */
namespace GarbeRen.Revit.Commands;

[Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.ReadOnly)]
[Autodesk.Revit.Attributes.RegenerationAttribute(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
public class ViewSectionMarker : Autodesk.Revit.UI.IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Section/Elevation Marker");

            Autodesk.Revit.DB.Document doc = commandData.Application.ActiveUIDocument.Document;
            Autodesk.Revit.UI.UIDocument uiDoc = new(doc);

            // A second run while a dialog is recorded neither opens another one nor brings the
            // existing one forward.
            if (ExtApp.thisApp.ViewSectionMarker is null)
                ExtApp.thisApp.ShowViewSectionMarkerDialog(commandData.Application);
        }
        catch (Exception ex)
        {
            // Exceptions from reading the active document or showing the dialog end here as
            // Failed.
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(ViewSectionMarker)}", ex);
            return Autodesk.Revit.UI.Result.Failed;
        }

        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
