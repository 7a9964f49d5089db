/*
 * Opens the linked file options window for a saved document and returns at once, since the window
 * is shown modeless. The window is a Views class with the same name as this command, hence the
 * qualified name. It is filled with the document's linked files from SettingTools and given an
 * EditLinkedFiledOptHandler along with the external event that wraps it. A modeless window has no
 * Revit API context of its own, so API work started from it has to go through such an event.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using RibbonPanel = Autodesk.Revit.UI.RibbonPanel;
using Visibility = System.Windows.Visibility;

namespace GarbeRen.Revit.Commands;

[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class LinkedFileOptionDialog : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Linked File");
            var rvtApp = commandData.Application.Application;
            var uiDoc = commandData.Application.ActiveUIDocument;
            var uiApp = uiDoc.Application;
            var doc = uiDoc.Document;
            if (!string.IsNullOrEmpty(doc.PathName))
            {
                var optWindow = new Views.LinkedFileOptionDialog(doc);
                optWindow.RevitLinkedFiles = new ObservableCollection<LinkedFile>(SettingTools.GetRevitLinkedFiles(doc));
                var helper = new WindowInteropHelper(optWindow);
                // Setting Owner to Revit's main window keeps the window tied to Revit rather than
                // free-standing.
                helper.Owner = uiApp.MainWindowHandle;

                var handler = new EditLinkedFiledOptHandler();
                var exEvent = ExternalEvent.Create(handler);
                optWindow.m_Handler = handler;
                optWindow.m_ExEvent = exEvent;
                optWindow.Show();
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($@"Unhandled exception in {nameof(LinkedFileOptionDialog)}", ex);
            return Result.Failed;
        }

        return Result.Succeeded;
    }
}
