/*
 * Every command logs a usage event, makes Revit's main window the owner of its dialog through
 * WindowInteropHelper, and shows the dialog modally. Any exception becomes a logged critical error
 * and Result.Cancelled. Settings are saved only when the settings dialog returns true, and the
 * purge command only shows its dialog. The CAD link command opens its own transaction and works
 * through each checked, enabled drawing of the filtered option sets. For each one it duplicates
 * the source view, names the copy after the drawing, tags the view, links the drawing into that
 * view only, and tags the link with the same master set data.
 */
using System;
using System.Linq;
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Commands;

// The Master Set Tools panel: the master set settings, the views of the solved option sets (CAD
// links of their exported drawings, or the solved Revit models), and the purge of unused master set
// views and files.

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class EditMasterSetSettings : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Master Set Tools - Master Set Settings");
            var uiapp = commandData.Application;
            // Both Refresh calls run before ShowDialog, so whatever they load is in place when the
            // window opens.
            var v = new Views.MasterSetSettings(uiapp.ActiveUIDocument.Document);
            v.RefreshViewSettings();
            v.RefreshSheetExportSettings();
            // Giving the WPF window Revit's main window handle as Owner keeps the dialog in front
            // of Revit. The helper object itself is not kept.
            new WindowInteropHelper(v) { Owner = uiapp.MainWindowHandle };
            // ShowDialog returns a bool?, so only an explicit true calls SaveViewSettings. Closing
            // the window any other way skips the save.
            if (v.ShowDialog() == true)
                v.SaveViewSettings(true);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(EditMasterSetSettings)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class InsertSolvedDWGLinks : IExternalCommand
{
    /// <summary>
    /// For each exported drawing ticked in the dialog, a copy of its source view named after the
    /// drawing, with the drawing linked into it. View and link carry the option set's code
    /// (MasterSetData), as ProjectTools.GetCADLinks reads them back.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Master Set Tools - CAD Link Views");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;

            var v = new Views.CreateSolvedCADLinkViews(doc);
            new WindowInteropHelper(v) { Owner = uiapp.MainWindowHandle };
            // Cancelling returns before any transaction opens, so nothing in the model changes.
            if (v.ShowDialog() != true) return Result.Cancelled;

            SchemaDto schemMasterSetView = SchemaProvider.MasterSetViewSchema();
            SchemaDto schemMasterSetData = SchemaProvider.MasterSetDataSchema();
            // View names must be unique, so a drawing whose file name is already a view name is
            // skipped rather than renamed. Each new name is added to the set, so two drawings
            // sharing a file name in one run create only one view.
            var existingNames = new System.Collections.Generic.HashSet<string>(new FilteredElementCollector(doc).OfClass(typeof(View)).Cast<View>().Select(vw => vw.Name));
            // numSelected counts every checked, enabled drawing, and numCreated only those that
            // got a view. For example, five ticked drawings with two skipped report "3 of 5
            // selected Views Created".
            int numSelected = 0, numCreated = 0;
            using (var t = new Transaction(doc, "Create Solved CAD Link Views"))
            {
                t.Start();
                // Only the option sets left after the dialog's filtering are walked. Drawings
                // checked in other sets are neither counted nor created.
                foreach (SolvedOptionSet sost in v.SolvedOptionSetsFiltered)
                {
                    foreach (ExportedView ev in sost.ExportedViewGroups.SelectMany(g => g.ExportedViews).Where(e => e.IsChecked && e.IsEnabled))
                    {
                        numSelected++;
                        // The drawing was exported from this project's view of the same id.
                        if (!(doc.GetElement(new ElementId(ev.ViewId)) is View source) || existingNames.Contains(ev.DrawingFileName)) continue;
                        // Duplicate without detailing copies the view alone. The call returns an
                        // ElementId, so the new view is looked up before it is renamed.
                        var view = (View)doc.GetElement(source.Duplicate(ViewDuplicateOption.Duplicate));
                        view.Name = ev.DrawingFileName;
                        existingNames.Add(view.Name);

                        var viewDao = ElementDaoFactory.Create(view);
                        var entMasterSetView = EntityDao.EntityDaoFactory.CreateFromSchema(schemMasterSetView);
                        // SourceViewId ties the copy back to its source by element id, while the
                        // master set data entity stores the source's name.
                        entMasterSetView.Set<long>("SourceViewId", source.Id.Value);
                        viewDao.SetEntity(entMasterSetView);
                        viewDao.SetEntity(MasterSetData(schemMasterSetData, sost.OptionSet.Code, source.Name));

                        // ThisViewOnly keeps the drawing visible only in the new view. linkId is
                        // the id of the created import, and that import receives the same option
                        // set code and source name as the view.
                        doc.Link(ev.DrawingFilePath, new DWGImportOptions { ThisViewOnly = true }, view, out ElementId linkId);
                        ElementDaoFactory.Create(doc.GetElement(linkId)).SetEntity(MasterSetData(schemMasterSetData, sost.OptionSet.Code, source.Name));
                        numCreated++;
                    }
                }
                t.Commit();
            }
            // Shown after Commit, so the counts match what the transaction kept.
            TaskDialog.Show("Create Solved CAD Link Views", numCreated + " of " + numSelected + " selected Views Created");
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(InsertSolvedDWGLinks)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }

    /// <summary>
    /// Builds the entity written to both the view and its link: the option set code plus the source
    /// view name. It is called twice per drawing, so each element gets its own entity object.
    /// </summary>
    private static GarbeRen.DataIsolation.Interfaces.IEntityDao MasterSetData(SchemaDto schema, string optionSetCode, string sourceViewName)
    {
        var ent = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
        ent.Set<string>("OptionSetCode", optionSetCode);
        ent.Set<string>("SourceViewName", sourceViewName);
        return ent;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class CreateSolvedRevitLinkViews : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Master Set Tools - Revit Link Views");
            var uiapp = commandData.Application;
            // The dialogs and all the work lie in the service. This command only logs the event
            // and turns exceptions into Cancelled.
            new CreateSolvedRevitLinkViewsService(uiapp.ActiveUIDocument.Document, uiapp, uiapp.ActiveUIDocument).CreateSolvedRevitLinkViews();
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(CreateSolvedRevitLinkViews)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class PurgeMasterSet : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Master Set Tools - Purge Unused");
            var uiapp = commandData.Application;
            var v = new Views.PurgeMasterSet(uiapp.ActiveUIDocument.Document);
            new WindowInteropHelper(v) { Owner = uiapp.MainWindowHandle };
            // The dialog result is not read, so the command reports Succeeded however the window
            // is closed.
            v.ShowDialog();
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(PurgeMasterSet)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}
