using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;

namespace GarbeRen.Revit.Commands;

// The Detail Management panel. The detail settings name the master detail project (a Revit link),
// the template sheet and the destination project that holds the detail sheets; the commands assign
// details to detail bubbles, collect them onto sheets, update the bubbles from the sheets, and
// browse them.

internal static class DetailCommandTools
{
    /// <summary>
    /// The project the detail sheets are in: the destination project of the settings (opened when
    /// it is not open yet), or the active project when none is set or it cannot be opened.
    /// </summary>
    internal static Document GetDestinationDocument(UIApplication uiapp, Document doc, string lspecFile, DetailSettingsViewModel vm)
    {
        if (vm.SelDestinationProject == null) return doc;
        return DetailSettingTools.OpenDestinationProject(uiapp, lspecFile, vm) ?? doc;
    }

    internal static void ShowCheckSettings() =>
        MessageBox.Show("Please check Detail Settings.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class EditDetailSettings : IExternalCommand
{
    /// <summary>Loads the saved detail settings into the dialog and saves them back on OK.</summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Detail Management - Detail Settings");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;

            var v = new Views.DetailSettings(doc);
            var vm = (DetailSettingsViewModel)v.DataContext;
            // Restoring the template sheet activates its family symbol, which needs a transaction.
            using (var t = new Transaction(doc, "Detail Settings"))
            {
                t.Start();
                vm.CopyFrom(DetailSettingTools.GetDetailSettings(vm.lspecFile), null, true);
                t.Commit();
            }
            new WindowInteropHelper(v) { Owner = uiapp.MainWindowHandle };
            if (v.ShowDialog() == true)
            {
                var model = new DetailSettingsModel();
                vm.CopyTo(model);
                DetailSettingTools.SaveDetailSettings(vm.lspecFile, model);
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(EditDetailSettings)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AssignDetail : IExternalCommand
{
    /// <summary>Opens the detail picker for the detail bubbles selected in the active view.</summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Detail Management - Assign Detail");
            if (ExtApp.thisApp.EditDetailBubble is null)
                ExtApp.thisApp.ShowEditDetailBubble(commandData.Application);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AssignDetail)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class CollectDetails : IExternalCommand
{
    /// <summary>
    /// Imports the details the project's bubbles name from the master detail project, places them on
    /// detail sheets (from the template sheet) and writes the sheet numbers back on the bubbles.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Detail Management - Collect Details");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            DetailSettingsViewModel vm = DetailSettingTools.GetDetailSettingsViewModel(doc, lspecFile, null, true);
            if (!DetailSettingTools.IsSelReferenceProjectGood(doc, lspecFile) || vm.SelTemplateSheet is null)
            {
                DetailCommandTools.ShowCheckSettings();
                return Result.Cancelled;
            }

            List<AnnotationSymbol> bubbles = DetailSettingTools.GetDetailBubbles(doc, false);
            if (!bubbles.Any())
            {
                MessageBox.Show("The project has no assigned detail bubbles.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                return Result.Succeeded;
            }

            Document referenceDoc = ProjectTools.GetDocumentFromRevitLink(doc, DetailSettingTools.GetSelReferenceProject(doc, lspecFile));
            Document destinationDoc = DetailCommandTools.GetDestinationDocument(uiapp, doc, lspecFile, vm);

            List<ViewDrafting> importedViews = null;
            DetailSettingTools.ImportDetails(destinationDoc, vm, bubbles, referenceDoc, ref importedViews, false);
            if (importedViews != null && importedViews.Any()) DetailSettingTools.CloseViewAfterImporting(destinationDoc, importedViews);
            DetailSettingTools.CollectDetails(doc, destinationDoc, vm, bubbles, false);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(CollectDetails)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class PurgeDetail : IExternalCommand
{
    /// <summary>
    /// Update Details: the bubbles take the sheet and viewport numbers the detail sheets show now,
    /// and what no longer matches is listed for review.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Detail Management - Update Details");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            if (!DetailSettingTools.IsSettingsGoodForPurging(doc, lspecFile))
            {
                DetailCommandTools.ShowCheckSettings();
                return Result.Cancelled;
            }

            DetailSettingsViewModel vm = DetailSettingTools.GetDetailSettingsViewModel(doc, lspecFile, null, false);
            List<AnnotationSymbol> bubbles = DetailSettingTools.GetDetailBubbles(doc, false);
            Document destinationDoc = DetailCommandTools.GetDestinationDocument(uiapp, doc, lspecFile, vm);
            List<ViewSheet> sheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, vm);
            List<Viewport> viewports = DetailSettingTools.GetViewPortsInSheets(destinationDoc, sheets, null);

            using (var tg = new TransactionGroup(doc, "Update Details"))
            {
                tg.Start();
                DetailSettingTools.UpdateDetailBubblesInformation(doc, bubbles, viewports);
                tg.Assimilate();
            }
            if (bubbles.Any() || viewports.Any())
                ExtApp.thisApp.ShowReviewDetailAssociations(uiapp, doc, destinationDoc, bubbles, viewports);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(PurgeDetail)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class DetailBrowser : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Detail Management - Detail Browser");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            DetailSettingsViewModel vm = DetailSettingTools.GetDetailSettingsViewModel(doc, lspecFile, null, false);
            ExtApp.thisApp.ShowDetailBrowser(uiapp, doc, DetailCommandTools.GetDestinationDocument(uiapp, doc, lspecFile, vm));
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(DetailBrowser)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}
