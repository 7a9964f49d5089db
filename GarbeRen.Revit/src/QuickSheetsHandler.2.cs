/*
 * Performs the quick sheets panel's pending request inside a Revit external event. It dispatches
 * on request to the sheet tools to refresh, edit, clone, delete or open sheets, insert views, or
 * purge master set views. The edit, clone, delete and open cases act on the item currently
 * selected in the panel's tree. A refresh shows its own messages when the GarbeRen file is missing
 * or unreadable; other errors are only logged. WaitingForRevit is cleared once the try block
 * finishes, whether the request succeeded or threw inside it.
 */
using System;
using System.IO;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Views;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

public class QuickSheetsHandler : IExternalEventHandler
{
    public QuickSheetsRequest request;
    public QuickSheetsPanel vQuickSheets;

    public QuickSheetsHandler() { }

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(QuickSheetsHandler)}.{request.ToString()}");

        // The UI document and document are read once here and shared by every request case below.
        var uidoc = app.ActiveUIDocument;
        Document doc = uidoc.Document;

        try
        {
            switch (request)
            {
                case QuickSheetsRequest.RefreshAll:
                    // FileNotFoundException must be caught before IOException because it derives
                    // from it; C# rejects the reverse order.
                    try
                    {
                        SheetTools.RefreshSheets(doc, vQuickSheets);
                    }
                    catch (FileNotFoundException ex)
                    {
                        FileNotFoundException e = ex;
                        Logger.LogWarning("GarbeRen XML file not found during refresh");
                        MessageBox.Show("GarbeRen configuration file not found. Please check your project settings.",
                            "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    catch (IOException ex)
                    {
                        IOException e = ex;
                        Logger.LogWarning("Error accessing GarbeRen XML file");
                        MessageBox.Show("Unable to access GarbeRen configuration file.",
                            "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    break;
                case QuickSheetsRequest.EditSheet:
                    // The selected tree item is cast directly. A selection that is not a
                    // ViewSheetModel throws, and the outer catch logs it.
                    var editModel = (ViewSheetModel)vQuickSheets.tvSheets.SelectedItem;
                    SheetTools.EditSheet(doc, editModel, vQuickSheets);
                    break;
                case QuickSheetsRequest.CloneSheet:
                    var cloneModel = (ViewSheetModel)vQuickSheets.tvSheets.SelectedItem;
                    SheetTools.CloneSheet(doc, cloneModel, app, vQuickSheets);
                    break;
                case QuickSheetsRequest.DeleteSheet:
                    var deleteModel = (ViewSheetModel)vQuickSheets.tvSheets.SelectedItem;
                    SheetTools.DeleteSheet(doc, deleteModel);
                    vQuickSheets.tvSheets.Focus();
                    break;
                case QuickSheetsRequest.OpenSheet:
                    var openModel = (ViewSheetModel)vQuickSheets.tvSheets.SelectedItem;
                    // A null model, a model without a sheet, or a sheet no longer valid in the
                    // document gets a warning instead of a view switch.
                    if (openModel?.ViewSheet == null || !openModel.ViewSheet.IsValidObject)
                    {
                        Logger.LogWarning("QuickSheets.OpenSheet: Selected sheet reference is invalid (deleted or undone).");
                        MessageBox.Show("The selected sheet is no longer available (it may have been deleted or undone). " +
                                       "Please refresh the sheet list and try again.");
                    }
                    else
                    {
                        // Setting ActiveView opens the sheet in Revit's UI.
                        app.ActiveUIDocument.ActiveView = openModel.ViewSheet;
                    }
                    vQuickSheets.tvSheets.Focus();
                    break;
                case QuickSheetsRequest.InsertView:
                    SheetTools.InsertViewsToActiveSheet(doc, uidoc);
                    break;
                case QuickSheetsRequest.PurgeViews:
                    SheetTools.PurgeMasterSetViews(doc);
                    break;
            }
        }
        catch (Exception ex)
        {
            Logger.LogCritical($"Error in {nameof(QuickSheetsHandler)}.{nameof(Execute)}", ex);
        }

        // Cleared after the outer try/catch, so the panel is released whether the request
        // succeeded or was logged as an error.
        vQuickSheets.WaitingForRevit = false;
    }

    public string GetName() => null;
}
