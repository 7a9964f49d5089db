/*
 * Ribbon command that logs its use and asks the shared add-in instance, ExtApp.thisApp, to show
 * the batch option browser for the current Revit UI application. Any exception in these steps is
 * logged as critical and reported to Revit as a failed command.
 */
namespace GarbeRen.Revit.Commands;

[Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.Manual)]
public class BatchOptionBrowser : Autodesk.Revit.UI.IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Batch");

            Autodesk.Revit.ApplicationServices.Application app = commandData.Application.Application;
            Autodesk.Revit.DB.Document doc = commandData.Application.ActiveUIDocument.Document;

            ExtApp.thisApp.ShowBatchOptionBrowser(commandData.Application);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(BatchOptionBrowser)}", ex);
            // Returning Failed tells Revit the command did not complete, and the message parameter
            // is left as it came in.
            return Autodesk.Revit.UI.Result.Failed;
        }

        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
