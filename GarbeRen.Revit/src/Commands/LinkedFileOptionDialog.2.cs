/*
 * Shows the modeless linked-file option dialog for a saved document, filled with the linked files
 * that SettingTools finds in it. The dialog is given an EditLinkedFiledOptHandler and the external
 * event created for it. Model changes requested from the window can then run through that event
 * after Execute has returned. Exceptions are logged and give Cancelled.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Services.Settings;
using GarbeRen.Revit.Services.Settings.Admin;
using GarbeRen.Revit.Tools.Admin;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.ObjectModel;
using System.Windows.Interop;

namespace GarbeRen.Revit.Commands
{
    [Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual)]
    [Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)]

    public class LinkedFileOptionDialog : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
        {
            try
            {
                Logger.LogEvent("Option - Linked File");
                Autodesk.Revit.ApplicationServices.Application application = commandData.Application.Application;
                UIDocument activeUIDocument = commandData.Application.ActiveUIDocument;
                UIApplication uiapp = activeUIDocument.Application;
                Autodesk.Revit.DB.Document document = activeUIDocument.Document;
                // An unsaved document has an empty PathName; then no dialog opens and Succeeded is
                // still returned.
                if (!string.IsNullOrEmpty(document.PathName))
                {
                    GarbeRen.Revit.Views.LinkedFileOptionDialog dialog = new GarbeRen.Revit.Views.LinkedFileOptionDialog(document);
                    // Wrapping the list in an ObservableCollection lets WPF bindings in the dialog
                    // see items added to or removed from it later.
                    dialog.RevitLinkedFiles = new ObservableCollection<LinkedFile>(SettingTools.GetRevitLinkedFiles(document));
                    WindowInteropHelper helper = new WindowInteropHelper(dialog);
                    helper.Owner = uiapp.MainWindowHandle;
                    EditLinkedFiledOptHandler handler = new EditLinkedFiledOptHandler();
                    ExternalEvent externalEvent = ExternalEvent.Create(handler);
                    // The dialog keeps both the handler and its event, because a modeless window
                    // cannot call the Revit API directly and has to raise the event instead.
                    dialog.m_Handler = handler;
                    dialog.m_ExEvent = externalEvent;
                    // Show, not ShowDialog, is used, so Execute returns at once and the dialog
                    // lives on after the command ends.
                    dialog.Show();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(LinkedFileOptionDialog)}", ex);
                Result result = Result.Cancelled;
                ProjectData.ClearProjectError();
                return result;
            }

            return Result.Succeeded;
        }
    }
}
