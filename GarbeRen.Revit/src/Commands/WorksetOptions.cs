/*
 * Shows the workset options dialog modally for the active document. The steps are to log the
 * event, give the dialog the settings file path, set Revit's main window as owner, and wait for
 * the dialog to close. Errors are logged as critical and return Failed.
 */
namespace GarbeRen.Revit.Commands;

[Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.ReadOnly)]
public class WorksetOptions : Autodesk.Revit.UI.IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Workset");

            Autodesk.Revit.UI.UIApplication uiApp = commandData.Application;
            Autodesk.Revit.ApplicationServices.Application app = commandData.Application.Application;
            Autodesk.Revit.DB.Document doc = commandData.Application.ActiveUIDocument.Document;

            Views.WorksetOptions optionsView = new(doc);
            // Set before ShowDialog so the path is in place before the window is shown.
            optionsView.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            System.Windows.Interop.WindowInteropHelper interopHelper = new(optionsView);
            // Parenting to Revit's main window keeps the modal dialog in front of Revit.
            interopHelper.Owner = uiApp.MainWindowHandle;

            // Blocks until the user closes the dialog.
            optionsView.ShowDialog();
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(WorksetOptions)}", ex);
            return Autodesk.Revit.UI.Result.Failed;
        }

        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
