/*
 * Opens a modal dialog for global parameter options on the active document. The dialog is given
 * the settings file path from GarbeRenDefaults and parented to the Revit main window, and the
 * command returns only after the dialog closes. The command's transaction mode is ReadOnly, and
 * any exception is logged as critical and returns Failed.
 */
namespace GarbeRen.Revit.Commands;

[Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.ReadOnly)]
public class GlobalParameterOptions : Autodesk.Revit.UI.IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Global Parameter");

            Autodesk.Revit.UI.UIApplication uiApp = commandData.Application;
            Autodesk.Revit.ApplicationServices.Application app = commandData.Application.Application;
            Autodesk.Revit.DB.Document doc = commandData.Application.ActiveUIDocument.Document;

            Views.GlobalParameterOptions optionsView = new(doc);
            // lspecFile is assigned after construction but before ShowDialog, so it is in place
            // before the window first appears.
            optionsView.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            System.Windows.Interop.WindowInteropHelper interopHelper = new(optionsView);
            // With Revit's main window as owner, the WPF dialog stays above Revit and minimises
            // with it.
            interopHelper.Owner = uiApp.MainWindowHandle;

            // ShowDialog blocks until the user closes the dialog, so Succeeded is returned only
            // afterwards.
            optionsView.ShowDialog();
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(GlobalParameterOptions)}", ex);
            return Autodesk.Revit.UI.Result.Failed;
        }

        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
