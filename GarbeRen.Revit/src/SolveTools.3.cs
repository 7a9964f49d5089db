/*
 * Runs post-solve steps for a project. It adds newly created detail sheets to the sheet sets named
 * in the settings file. It moves each section's viewer by the offset between the view origin and
 * its stored marker. It runs the phase's Dynamo scripts and application macros in sort order, and
 * exports eligible views to DWG before reloading CAD links. Routine and export errors go to the
 * shared failure list on ExtApp.thisApp.sl and to the log, and do not propagate.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.Controllers;
using System;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Revit.Application;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using System.Collections;

namespace GarbeRen.Revit;

// Helper functions for solving GarbeRen project files

public static partial class SolveTools
{
    #region Private Methods

    /// <summary>
    /// Reads PDF output sheet set settings from the spec file and appends the document's detail
    /// sheets to every sheet set whose name appears there, inserting them at the end.
    /// </summary>
    private static void AddDetailSheetsToSelectedPDFOutputSets(Document destinationDoc, DetailSettingsViewModel viewModel, string lspecfile, UIApplication uiapp)
    {
        // Any exception inside is only logged as a warning, so sheets may already have been added
        // to some sets when a later step fails.
        try
        {
            // Read the DetailSettings.LSPEC to get PDFOutputSheetSets
            var detailSettings = DetailSettingTools.GetDetailSettings(lspecfile);
            
            // Build a lookup dictionary of PDFOutputSheetSetSetting entries by SheetSetName
            var pdfOutputSetSettings = new Dictionary<string, PDFOutputSheetSetSetting>(StringComparer.OrdinalIgnoreCase);
            // With no PDFOutputSheetSets the dictionary stays empty and the method does nothing
            // further.
            if (detailSettings.PDFOutputSheetSets != null)
            {
                foreach (var setting in detailSettings.PDFOutputSheetSets)
                {
                    // Entries without a set name cannot be matched to a sheet set, so they are
                    // ignored.
                    if (setting == null || string.IsNullOrEmpty(setting.SheetSetName))
                        continue;
                    
                    // The dictionary ignores case, so "Set A" and "SET A" share one key and the
                    // later entry wins.
                    pdfOutputSetSettings[setting.SheetSetName] = setting;
                }
            }
            
            // If we have PDF metadata, get the detail sheets and add them to the appropriate sheet sets
            if (pdfOutputSetSettings.Any())
            {
                // Get the newly added detail sheets from the destinationDoc
                var newDetailSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, viewModel);
                
                // With no detail sheets found there is nothing to add, so the sheet set lookup is
                // skipped.
                if (newDetailSheets.Any())
                {
                    // Get all sheet sets in the document
                    var sheetSets = SettingTools.GetLotJobSheetSets(destinationDoc);
                    
                    // Filter to only the sheet sets we need
                    var targetSheetSets = new List<ViewSheetSet>();
                    foreach (var sheetSet in sheetSets)
                    {
                        // Matching uses the dictionary's case-insensitive comparer, and entries
                        // without a ViewSheetSet are passed over.
                        if (sheetSet.ViewSheetSet != null && pdfOutputSetSettings.ContainsKey(sheetSet.ViewSheetSet.Name))
                            targetSheetSets.Add(sheetSet.ViewSheetSet);
                    }
                    
                    // Add the new detail sheets to the target sheet sets
                    if (targetSheetSets.Any())
                    {
                        // Use AtEnd as the default position for adding to PDF output sets
                        DetailSettingTools.AddDetailSheetsToViewSheetSets(destinationDoc, newDetailSheets, targetSheetSets, uiapp, 
                            DetailSheetInsertPosition.AtEnd, "", pdfOutputSetSettings);
                    }
                }
            }
        }
        catch (Exception ex)
        {
            // Failures are logged as warnings only, so the calling solve continues.
            Logger.LogWarning($"{nameof(SolveTools)}.{nameof(AddDetailSheetsToSelectedPDFOutputSets)}: Failed to add detail sheets to PDF output sets - {ex.Message}");
        }
    }

    /// <summary>
    /// For every non-template section view with a resolvable marker, moves the section's viewer
    /// element by the difference between the marker point and the view origin. Exceptions are not
    /// caught here.
    /// </summary>
    public static void ResetViewSectionMarkers(Document doc)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ResetViewSectionMarkers)}");
        // Collects section view instances only, excluding view types.
        var sections = new FilteredElementCollector(doc)
            .OfClass(typeof(ViewSection))
            .WhereElementIsNotElementType();

        foreach (ViewSection it in sections)
        {
            // View templates have no placed viewer to move.
            if (it.IsTemplate)
                continue;

            var oMovingVSM = new ViewSectionModel(it);
            oMovingVSM.Marker = OptionTools.GetViewSectionMarker(doc, it);
            // Sections without a stored marker are left where they are.
            if (oMovingVSM.Marker == null) 
                continue;
            
            var oMovingVS = oMovingVSM.View;
            // The offset is marker minus origin. With origin X 10 and marker X 4, OldX = -(10 - 4)
            // = -6, so the viewer moves 6 units in negative X.
            var OldX = -(oMovingVS.Origin.X - oMovingVSM.Marker.X);
            var OldY = -(oMovingVS.Origin.Y - oMovingVSM.Marker.Y);
            var selectedElements = new List<ElementId>();
            // Only the viewer element is moved, not the view itself.
            selectedElements.Add(oMovingVSM.Viewer.Id);
            
            // Z is fixed at 0, so the move stays in the plan plane.
            MoveElementsSafely(doc, selectedElements, new XYZ(OldX, OldY, 0));
        }
    }

    /// <summary>
    /// Runs the solve routines belonging to the given phase, in ascending SortOrder. Each one runs
    /// only if its rule is empty or evaluates true against the option selections. A failing routine
    /// adds a failure message and the loop moves on to the next.
    /// </summary>
    public static void ExecuteSolveRoutines(
        Document doc, 
        FileInfo fiGarbeRen,
        List<OptSel> OptSels, List<RevitSolveRoutine>? SolveRoutines,
        RevitSolveRoutine.SolveRoutinePhase phase)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExecuteSolveRoutines)}");
        var uiDoc = new UIDocument(doc);
        // A null or empty routine list runs nothing.
        if (SolveRoutines != null && SolveRoutines.Count > 0)
        {
            foreach (var SolveRoutine in SolveRoutines.Where(sr => sr.SolveRoutinePhaseProperty == phase)
                                                      .OrderBy(sr => sr.SortOrder))
            {
                // An empty rule means the routine always runs for this phase.
                if (!string.IsNullOrEmpty(SolveRoutine.Rule) && !OptionRule.SolveRule(OptSels!, SolveRoutine.Rule))
                    continue;

                if (SolveRoutine.RoutineType == RevitSolveRoutine.SolveRoutineType.DynamoScript)
                {
                    try
                    {
                        if (SolveRoutine.IsRelativePath)
                            SolveRoutine.RoutinePath = Path.GetFullPath(Path.Combine(fiGarbeRen.Directory.FullName, SolveRoutine.RoutinePath));
                        var ret = ProjectTools.ExecuteDynamo(uiDoc.Application, SolveRoutine.RoutinePath);
                        // A non-success return code does not throw. It is recorded as a failure
                        // message and execution continues.
                        if (ret != Common.Dynamo.DynamoReturnCode.success)
                        {
                            var app = ExtApp.thisApp;
                            app.sl.Failed = false;
                            app.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Error executing post-solve Dynamo Solve Routine '" + SolveRoutine.RoutinePath + "'"));
                        }
                    }
                    catch (Exception ex)
                    {
                        var app = ExtApp.thisApp;
                        app.sl.Failed = false;
                        app.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error executing post-solve Dynamo Solve Routine '" + SolveRoutine.RoutinePath + "' : " + ex.Message));
                        Logger.LogError("ExecuteSolveRoutines", ex);
                    }
                }
                else if (SolveRoutine.RoutineType == RevitSolveRoutine.SolveRoutineType.ApplicationMacro)
                {
                    try
                    {
                        Autodesk.Revit.DB.Macros.MacroManager? mm = null;
                        if (SolveRoutine.RoutineType == RevitSolveRoutine.SolveRoutineType.ApplicationMacro)
                            mm = Autodesk.Revit.DB.Macros.MacroManager.GetMacroManager(doc.Application);

                        // RoutinePath is expected as "Module/Macro". For example, "Tools/Run"
                        // gives module "Tools" and macro "Run". A path without "/" throws when
                        // taking index 1, which the catch below records.
                        var macroModuleName = SolveRoutine.RoutinePath.Split("/")[0];
                        var macroName = SolveRoutine.RoutinePath.Split("/")[1];
                        // Only the first module with an exact, case-sensitive name match is used.
                        // If no module matches, nothing runs and no message is added.
                        foreach (var module in mm!)
                        {
                            if (module.Name == macroModuleName)
                            {
                                module.GetMacro(macroName).Execute();
                                break;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        var app = ExtApp.thisApp;
                        app.sl.Failed = false;
                        app.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error executing post-solve Macro Solve Routine '" + SolveRoutine.RoutinePath + "' : " + ex.Message));
                        Logger.LogError("ExecuteSolveRoutines", ex);
                    }
                }
            }
        }
    }
    /// <summary>
    /// Exports eligible views and sheets to DWG next to the project file, then reloads CAD links
    /// from the exported files and deletes PCP files in that folder.
    /// </summary>
    private static void ExportProjectViews(string lspecfile, Document doc, OptSet ost, List<ViewModel> ExportViews, bool Mirror, RevitProjectFile rpf, FileInfo? fiRedirectedSolveFile = null)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExportProjectViews)}");
        // Cloud models are exported only when a redirected solve file supplies a local location.
        if (!doc.IsModelInCloud || fiRedirectedSolveFile != null)
        {
            var ps = GarbeRenXml.GetProjectSettings(lspecfile);
            FileInfo? fiProject = null;
            if (!doc.IsModelInCloud) fiProject = new FileInfo(doc.PathName);
            // A redirected solve file overrides the local path as the export location.
            if (fiRedirectedSolveFile != null) fiProject = fiRedirectedSolveFile;
            var DWGSettingElementId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema());            
            // Start from default DWGExportOptions, then use the predefined setting if one is stored
            var DWGExportOptions = new DWGExportOptions();
            DWGExportOptions.LineScaling = LineScaling.PaperSpace;
            // When a stored DWG setting exists, its predefined options replace the defaults
            // entirely, including the paper-space line scaling set just above.
            if (DWGSettingElementId != null) DWGExportOptions = Autodesk.Revit.DB.DWGExportOptions.GetPredefinedOptions(doc, doc.GetElement(DWGSettingElementId).Name);
            var flsExported = new List<FileModel>();

            // Collects elements from both the Sheets and Views categories.
            IEnumerable<View> vSel = new FilteredElementCollector(doc)
                    .WherePasses(new LogicalOrFilter([
                        new ElementCategoryFilter(BuiltInCategory.OST_Sheets),
                                new ElementCategoryFilter(BuiltInCategory.OST_Views)
                            ]))
                    .Select(v => (View)v);

            // Filter out template views and views without valid export data
            var validatedElements = vSel
                .Select(v => new { 
                    element = v, 
                    viewDao = ElementDaoFactory.Create(v)
                })
                .Select(v => new {
                    v.element,
                    v.viewDao,
                    entityDao = v.viewDao.GetEntity(SchemaProvider.ExportViewSchema((ElementDao)v.viewDao))
                })
                .Where(v => !v.element.IsTemplate && v.entityDao.IsValid())
                .Select(v => ((ElementDao)v.viewDao).GetElement());

            foreach (View view in validatedElements)
            {
                // Eligibility depends on the option set and the supplied export view list, so
                // views can still be skipped after validation.
                if (!DwgExporter.IsViewEligibleForExport(view, ost, ExportViews))
                    continue;

                IList<ElementId> viewIdList = new List<ElementId>();
                viewIdList.Add(view.Id);

                var exportFileName = DwgExporter.GetExportFileName(view, ost, Mirror);

                try
                {
                    // Ensure export options are up-to-date (same setting name might be used by multiple views)
                    var currentDWGExportOptions = new DWGExportOptions();
                    // Options are rebuilt for each view, so changes made while exporting one view
                    // do not carry into the next.
                    if (DWGSettingElementId != null) currentDWGExportOptions = Autodesk.Revit.DB.DWGExportOptions.GetPredefinedOptions(doc, doc.GetElement(DWGSettingElementId).Name);
                    
                    // Exported files are appended to flsExported, which later drives the CAD link
                    // reload.
                    DwgExporter.ProcessExportedView(doc, view, viewIdList, exportFileName, fiProject, DWGExportOptions, rpf, ost, flsExported, currentDWGExportOptions);
                }
                catch (Exception ex)
                {
                    // One view's export failure marks the solve as failed but does not stop the
                    // remaining exports.
                    ExtApp.thisApp.sl.Failed = true;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error exporting view DWG : " + ex.Message));
                    Logger.LogError(nameof(ExportProjectViews), ex);
                }

            }

            // Reload CAD links after solve
            LinkTools.ReloadCADLinksAfterSolvingProject(doc, lspecfile, ps, flsExported);

            // Remove PCP files created by .NET DWG exporter
            if (fiProject != null && fiProject.Directory != null && fiProject.Directory.Exists)
            {
                try
                {
                    // Every PCP file in the folder is deleted, not only those from this export.
                    var pcpFiles = fiProject.Directory.GetFiles("*.PCP");
                    for (int i = 0; i < pcpFiles.Length; i++)
                    {
                        var pcpFile = pcpFiles[i];
                        // A file that cannot be deleted is logged and the loop continues with the
                        // rest.
                        try { pcpFile.Delete(); }
                        catch (Exception ex) { Logger.LogDebug($"Could not delete PCP file: {pcpFile.FullName}. Exception: {ex}"); Logger.LogWarning(ex); }
                    }
                }
                catch (Exception ex) { Logger.LogDebug($"Could not enumerate PCP files in directory: {fiProject.Directory.FullName}. Exception: {ex}"); Logger.LogWarning(ex); }
            }
        }
    }
    #endregion
}
