/*
 * Shows the remote server monitor as a single modeless window held on ExtApp.thisApp. The first
 * run creates it, parents it to Revit, refreshes it and shows it. Later runs, while the field
 * still holds the window, only focus it. Show returns at once, so the window stays open after the
 * command ends.
 */
namespace GarbeRen.Revit.Commands;

[Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.Manual)]
public class ServerMonitor : Autodesk.Revit.UI.IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Solve - GarbeRen Remote Monitor");

            Autodesk.Revit.UI.UIApplication uiApp = commandData.Application;
            Autodesk.Revit.ApplicationServices.Application app = commandData.Application.Application;
            Autodesk.Revit.DB.Document doc = commandData.Application.ActiveUIDocument.Document;

            // While the shared field holds a window, no second monitor is created.
            if (ExtApp.thisApp.ServerMonitor is null)
            {
                ExtApp.thisApp.ServerMonitor = new GarbeRen.Revit.Views.ServerMonitor();

                System.Windows.Interop.WindowInteropHelper interopHelper = new(ExtApp.thisApp.ServerMonitor);
                // Owner must be set before Show so the modeless window is tied to Revit's main
                // window from its first display.
                interopHelper.Owner = uiApp.MainWindowHandle;

                // RefreshAll is called before Show, so it runs before the window first appears.
                ExtApp.thisApp.ServerMonitor.RefreshAll();

                ExtApp.thisApp.ServerMonitor.Show();
            }
            else
            {
                ExtApp.thisApp.ServerMonitor.Focus();
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(ServerMonitor)}", ex);
            return Autodesk.Revit.UI.Result.Failed;
        }

        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
