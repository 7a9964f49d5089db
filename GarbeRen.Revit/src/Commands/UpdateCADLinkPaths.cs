/*
 * Opens the UpdateCADLinks dialog modally for the active document. It passes the dialog the
 * settings file path from GarbeRenDefaults and parents it to Revit's main window. Unlike the other
 * commands it logs no usage event; failures are logged as critical and return Failed.
 */
namespace GarbeRen.Revit.Commands;

[Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.ReadOnly)]
public class UpdateCADLinkPaths : Autodesk.Revit.UI.IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
        try
        {
            Autodesk.Revit.UI.UIApplication uiApp = commandData.Application;
            Autodesk.Revit.ApplicationServices.Application app = commandData.Application.Application;
            Autodesk.Revit.DB.Document doc = commandData.Application.ActiveUIDocument.Document;

            Views.UpdateCADLinks uclDialog = new(doc);
            // Assigned after construction and before ShowDialog, so the value is set before the
            // window is shown.
            uclDialog.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            System.Windows.Interop.WindowInteropHelper interopHelper = new(uclDialog);
            // Owning the dialog with Revit's main window keeps it in front of Revit.
            interopHelper.Owner = uiApp.MainWindowHandle;

            // Blocks until the dialog closes; only then is Succeeded returned.
            uclDialog.ShowDialog();
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(UpdateCADLinkPaths)}", ex);
            return Autodesk.Revit.UI.Result.Failed;
        }

        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
