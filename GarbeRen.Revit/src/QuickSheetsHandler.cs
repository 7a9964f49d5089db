/*
 * Carries out the Quick Sheets panel's pending request inside Revit's API context. The panel sets
 * the request and its own reference, then raises the event. Execute dispatches to SheetTools to
 * refresh, edit, clone, delete, open, insert views or purge views, mostly using the sheet
 * currently selected in the panel's tree. Errors are logged, and WaitingForRevit is cleared
 * afterwards.
 */
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;
using System.Windows;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit;

public class QuickSheetsHandler : IExternalEventHandler
{
    /// <summary>
    /// Must be set, together with vQuickSheets, before the event is raised; an unmatched value
    /// falls through the switch and does nothing.
    /// </summary>
    public QuickSheetsRequest request;
    public QuickSheetsPanel vQuickSheets;

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{"QuickSheetsHandler"}.{request.ToString()}");

        var uidoc = app.ActiveUIDocument;
        var doc = uidoc.Document;

        try
        {
            switch (request)
            {
                case QuickSheetsRequest.RefreshAll:
                    {
                        // This inner try turns configuration-file errors into specific messages.
                        // FileNotFoundException derives from IOException, so it must be caught
                        // first; any other exception goes on to the outer catch.
                        try
                        {
                            SheetTools.RefreshSheets(doc, vQuickSheets);
                        }
                        catch (FileNotFoundException ex)
                        {
                            ProjectData.SetProjectError(ex);
                            _ = ex;
                            Logger.LogWarning("GarbeRen XML file not found during refresh");

                            MessageBox.Show("GarbeRen configuration file not found. Please check your project settings.",
                                "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                            ProjectData.ClearProjectError();
                        }
                        catch (IOException ex2)
                        {
                            ProjectData.SetProjectError(ex2);
                            _ = ex2;
                            Logger.LogWarning("Error accessing GarbeRen XML file");
                            MessageBox.Show("Unable to access GarbeRen configuration file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                            ProjectData.ClearProjectError();
                        }

                        break;
                    }

                case QuickSheetsRequest.EditSheet:
                    {
                        // A direct cast: a null selection passes through as null to SheetTools,
                        // while an item of another type throws InvalidCastException, which the
                        // outer catch logs.
                        var viewSheetModel = (ViewSheetModel)vQuickSheets.tvSheets.SelectedItem;
                        SheetTools.EditSheet(doc, viewSheetModel, vQuickSheets);
                        break;
                    }

                case QuickSheetsRequest.CloneSheet:
                    {
                        var viewSheetModel = (ViewSheetModel)vQuickSheets.tvSheets.SelectedItem;
                        SheetTools.CloneSheet(doc, viewSheetModel, app, vQuickSheets);
                        break;
                    }

                case QuickSheetsRequest.DeleteSheet:
                    {
                        var viewSheetModel = (ViewSheetModel)vQuickSheets.tvSheets.SelectedItem;
                        SheetTools.DeleteSheet(doc, viewSheetModel);
                        // Gives keyboard focus back to the sheet tree after the delete.
                        vQuickSheets.tvSheets.Focus();
                        break;
                    }

                case QuickSheetsRequest.OpenSheet:
                    {
                        var viewSheetModel = (ViewSheetModel)vQuickSheets.tvSheets.SelectedItem;

                        // Guard: ensure the cached sheet element still exists before dereferencing.
                        // The sheet may have been deleted or undone since the item was added to the tree.
                        if (viewSheetModel == null ||
                            viewSheetModel.ViewSheet == null ||
                            viewSheetModel.ViewSheet.IsValidObject == false)
                        {
                            Logger.LogWarning("QuickSheets.OpenSheet: Selected sheet reference is invalid (deleted or undone).");
                            MessageBox.Show("The selected sheet is no longer available (it may have been deleted or undone). Please refresh the sheet list and try again.");
                        }
                        else
                        {
                            // Assigning ActiveView makes Revit switch its active view to this
                            // sheet.
                            app.ActiveUIDocument.ActiveView = viewSheetModel.ViewSheet;
                        }

                        vQuickSheets.tvSheets.Focus();
                        break;
                    }

                case QuickSheetsRequest.InsertView:
                    // Unlike the other sheet actions, this one ignores the tree selection and
                    // works on Revit's UI document.
                    SheetTools.InsertViewsToActiveSheet(doc, uidoc);
                    break;

                case QuickSheetsRequest.PurgeViews:
                    SheetTools.PurgeMasterSetViews(doc);
                    break;
            }
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            var ex2 = ex;
            Logger.LogCritical($"Error in {"QuickSheetsHandler"}.Execute", ex2);
            ProjectData.ClearProjectError();
        }

        // Reached after both success and a caught failure, so the panel stops waiting either way.
        vQuickSheets.WaitingForRevit = false;
    }

    public string GetName()
    {
        return null;
    }
}
