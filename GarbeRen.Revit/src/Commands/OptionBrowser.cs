/*
 * Ribbon command that logs its use and asks the shared ExtApp.thisApp instance to show the option
 * browser for the current Revit UI application.
 */
namespace GarbeRen.Revit.Commands;

[Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.Manual)]
public class OptionBrowser : Autodesk.Revit.UI.IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Option Browser");
            ExtApp.thisApp.ShowOptionBrowser(commandData.Application);
        }
        catch (Exception ex)
        {
            // Any exception, including one raised inside ShowOptionBrowser, is logged as critical
            // and reported as Failed.
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(OptionBrowser)}", ex);
            return Autodesk.Revit.UI.Result.Failed;
        }

        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
