/*
 * Opens a "Getting Links" progress window that does not block Revit, and leaves the work to a
 * LinkManagerHandler run through a Revit external event. The handler receives the dialog and its
 * own event. The dialog is shown and the event raised, so Execute returns before the handler runs.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.Common;

namespace GarbeRen.Revit.Commands;

[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class LinkManager : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Link Manager");
            var rvtApp = commandData.Application.Application;
            var uiDoc = commandData.Application.ActiveUIDocument;
            var uiApp = uiDoc.Application;
            var doc = uiDoc.Document;
            // An unsaved document has an empty PathName; then nothing opens and the command still
            // returns Succeeded.
            if (!string.IsNullOrEmpty(doc.PathName))
            {
                var progressDialog = new ProgressBarDialog(0, 100, 0, "Getting Links");
                // Only one progress dialog is kept on ExtApp.thisApp, so an earlier one is closed
                // first.
                if (ExtApp.thisApp.ProgressDialog != null)
                    ExtApp.thisApp.ProgressDialog.Close();
                ExtApp.thisApp.ProgressDialog = progressDialog;
                var handler = new LinkManagerHandler(progressDialog);
                var exEvent = ExternalEvent.Create(handler);
                handler.exEvent = exEvent;

                var helper = new WindowInteropHelper(progressDialog);
                helper.Owner = uiApp.MainWindowHandle;

                progressDialog.Show();
                exEvent.Raise();
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($@"Unhandled exception in {nameof(LinkManager)}", ex);
            return Result.Failed;
        }

        return Result.Succeeded;
    }
}
