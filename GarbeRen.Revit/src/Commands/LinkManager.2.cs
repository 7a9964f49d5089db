/*
 * Opens a modeless progress dialog titled "Getting Links" and hands the link work to
 * LinkManagerHandler through a Revit external event, but only for a document saved to a path. Any
 * progress dialog already stored on ExtApp is closed and replaced, so only the newest one stays
 * tracked there. Raising the event only queues the handler, so Execute returns Succeeded while the
 * dialog stays open. Exceptions are logged and give Cancelled.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Windows.Interop;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Services.Settings;
using GarbeRen.Revit.Services.Settings.Admin;
using GarbeRen.Revit.Tools;
using GarbeRen.Revit.Tools.Admin;
using GarbeRen.Revit.Tools.Autodim;
using GarbeRen.Revit.Controllers.Revit;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Handlers;
using System.Windows;
using GarbeRen.Revit.Services.Settings.Macro;
using GarbeRen.Revit.Services.Circulation;
using GarbeRen.Revit.Services.Shared.User;

namespace GarbeRen.Revit.Commands
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]

    public class LinkManager : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
        {
            try
            {
                Logger.LogEvent("Utilities - Link Manager");
                Autodesk.Revit.ApplicationServices.Application application = commandData.Application.Application;
                UIDocument activeUIDocument = commandData.Application.ActiveUIDocument;
                UIApplication uiapp = activeUIDocument.Application;
                Autodesk.Revit.DB.Document document = activeUIDocument.Document;
                // An unsaved document has an empty PathName; then no dialog is shown and Succeeded
                // is still returned.
                if (!string.IsNullOrEmpty(document.PathName))
                {
                    // The arguments set a 0 to 100 range starting at 0, and the same dialog object
                    // is given to the handler so the queued work can report into it.
                    ProgressBarDialog dialog = new ProgressBarDialog(0, 100, 0, "Getting Links");
                    if ((ExtApp.thisApp.ProgressDialog != null))
                    {
                        ExtApp.thisApp.ProgressDialog.Close();
                    }
                    ExtApp.thisApp.ProgressDialog = dialog;
                    LinkManagerHandler handler = new LinkManagerHandler(dialog);
                    ExternalEvent externalEvent = ExternalEvent.Create(handler);
                    // The handler is given a reference to its own external event, which it gets
                    // only after ExternalEvent.Create has returned.
                    handler.exEvent = externalEvent;
                    WindowInteropHelper helper = new WindowInteropHelper(dialog);
                    // Making Revit's main window the owner keeps the modeless dialog tied to
                    // Revit's window.
                    helper.Owner = uiapp.MainWindowHandle;
                    dialog.Show();
                    // Raise is called after Show, so the dialog is already visible when Revit
                    // later runs the handler in a valid API context.
                    externalEvent.Raise();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(LinkManager)}", ex);
                Result result = Result.Cancelled;
                ProjectData.ClearProjectError();
                return result;
            }

            return Result.Succeeded;
        }
    }
}
