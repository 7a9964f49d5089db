using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Macros;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using System.Windows;
using GarbeRen.Revit.ViewModels;
using GarbeRen.DataIsolation.Interfaces;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    public sealed partial class SolveTools
    {
        // crippling bug: https://thebuildingcoder.typepad.com/blog/2019/04/revit-2020-and-the-macro-manager-external-command-crash.html#18

        /// <summary>
        /// Adds detail sheets to PDF output sheet sets after detail solve is complete
        /// </summary>
        /// <param name="destinationDoc">Destination Revit document</param>
        /// <param name="viewModel">Detail settings view model</param>
        /// <param name="lspecfile">Path to LSPEC file</param>
        /// <param name="uiapp">Revit UI application</param>
        /// <remarks>
        /// It retrieves the saved detail settings (including PDF output settings)
        /// and adds the detail sheets to the appropriate PDF output sheet sets.
        /// </remarks>

        private static void AddDetailSheetsToSelectedPDFOutputSets(Document destinationDoc, DetailSettingsViewModel viewModel, string lspecfile, UIApplication uiapp)
        {
            // Every exception in this method is logged as a warning and swallowed. Failing to add
            // sheets to the PDF sets never stops the solve or shows anything to the user.
            try
            {
                // ========================================
                // STEP 1: Get Saved Detail Settings
                // ========================================

                // Retrieve the saved detail settings from the LSPEC file
                // This includes the PDFOutputSheetSets list which contains our PDF output mappings
                DetailSettingsModel savedSetting = DetailSettingTools.GetDetailSettings(lspecfile);

                // Create a lookup dictionary for quick access to PDF output settings by sheet set name
                Dictionary<string, PDFOutputSheetSetSetting> pdfOutputLookup = new Dictionary<string, PDFOutputSheetSetSetting>(StringComparer.OrdinalIgnoreCase);

                // Populate the lookup dictionary
                if (savedSetting.PDFOutputSheetSets != null)
                {
                    // Keys compare case-insensitively. If two settings share a sheet set name,
                    // differing only in case, the later one replaces the earlier one.
                    foreach (PDFOutputSheetSetSetting pdfSetting in savedSetting.PDFOutputSheetSets)
                    {
                        // Skip null or invalid entries
                        if (pdfSetting == null || string.IsNullOrEmpty(pdfSetting.SheetSetName))
                        {
                            continue;
                        }

                        // Store in dictionary using sheet set name as key (case-insensitive)
                        pdfOutputLookup[pdfSetting.SheetSetName] = pdfSetting;
                    }
                }

                // Exit early if no PDF output settings are configured
                if (!pdfOutputLookup.Any())
                {
                    // No PDF output sheet sets configured
                    return;
                }

                // ========================================
                // STEP 2: Get Existing Detail Sheets
                // ========================================

                // Get the list of detail sheets that were just created/updated
                List<ViewSheet> detailSheet = DetailSettingTools.GetExistingDetailSheets(destinationDoc, viewModel);

                // Exit early if no detail sheets exist
                if (!detailSheet.Any())
                {
                    return;
                }

                // ========================================
                // STEP 3: Get Sheet Sets That Need Detail Sheets
                // ========================================

                // Get all LotJob sheet sets in the destination document
                List<LotJobSheetSet> allLotJobSheetSets = SettingTools.GetLotJobSheetSets(destinationDoc);

                // Filter to only sheet sets that are in our PDF output lookup
                // These are the sheet sets that should receive detail sheets
                List<ViewSheetSet> sheetSetsToUpdate = new List<ViewSheetSet>();

                // Sheet set names are matched against the settings case-insensitively, through the
                // lookup's comparer. Sets whose ViewSheetSet is null are skipped.
                foreach (LotJobSheetSet lotJobSheetSet in allLotJobSheetSets)
                {
                    // Check if this sheet set has a PDF output setting
                    if (lotJobSheetSet.ViewSheetSet != null &&
                        pdfOutputLookup.ContainsKey(lotJobSheetSet.ViewSheetSet.Name))
                    {
                        // This sheet set should receive detail sheets
                        sheetSetsToUpdate.Add(lotJobSheetSet.ViewSheetSet);
                    }
                }

                // Exit if no sheet sets match our PDF output settings
                if (!sheetSetsToUpdate.Any())
                {
                    return;
                }

                // ========================================
                // STEP 4: Add Detail Sheets to PDF Output Sheet Sets
                // ========================================

                // The PDF output lookup is passed along with the detail sheets and the matching sheet sets
                DetailSettingTools.AddDetailSheetsToViewSheetSets(destinationDoc, detailSheet, sheetSetsToUpdate, uiapp, DetailSheetInsertPosition.AtEnd, "", pdfOutputLookup);
            }
            catch (Exception ex)
            {
                // Log errors but DON'T throw - this is a non-critical operation
                Logger.LogWarning($"{nameof(SolveTools)}.{nameof(AddDetailSheetsToSelectedPDFOutputSets)}: Failed to add detail sheets to PDF output sets - {ex.Message}");

                // Don't show error to user - this is a background operation
            }
        }

        /// <summary>
        /// Shifts each section head so it keeps its place on the sheet. The shift is the marker
        /// position minus the view origin, in plan only, and Z is never changed. Template views and
        /// views without a marker are skipped.
        /// </summary>
        public static void ResetViewSectionMarkers(Document doc)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ResetViewSectionMarkers)}");

            // Get all Section Views
            var collector = new FilteredElementCollector(doc);
            collector.OfClass(typeof(ViewSection)).WhereElementIsNotElementType();

            foreach (ViewSection view in collector)
            {
                if (view.IsTemplate) continue;

                // Create new ViewSectionModel from current view
                var vsm = new ViewSectionModel(view);

                // Get Marker for current view
                vsm.Marker = OptionTools.GetViewSectionMarker(doc, view);
                // Worked example: with the view origin at (10, 5) and the marker at (12, 3), the
                // head moves by (2, -2, 0).
                if (vsm.Marker != null)
                {

                    // Get New Location of Section View Marker
                    double x = -(vsm.View.Origin.X - vsm.Marker.X);
                    double y = -(vsm.View.Origin.Y - vsm.Marker.Y);

                    // Create ElementIdList of Current Viewer (Section Head)
                    var elemIds = new List<ElementId>();
                    elemIds.Add(vsm.Viewer.Id);

                    // Move Viewer based on the offset needed to make it appear the same on the Sheet
                    MoveElementsSafely(doc, elemIds, new XYZ(x, y, 0));
                }
            }
        }

        /// <summary>
        /// Runs only the routines for the given phase, in ascending SortOrder. A null or empty list
        /// does nothing. Each routine's failure is recorded and logged, and the loop moves on to
        /// the next routine.
        /// </summary>
        public static void ExecuteSolveRoutines(Document doc, FileInfo fiGarbeRen, List<OptSel> OptSels, List<RevitSolveRoutine> SolveRoutines, RevitSolveRoutine.SolveRoutinePhase phase)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExecuteSolveRoutines)}");
            // execute custom Post-Processing scripts
            UIDocument uidoc = new UIDocument(doc);

            if (SolveRoutines != null && SolveRoutines.Count > 0)
            {
                // A routine with an empty Rule always runs. Otherwise it runs only when the rule
                // evaluates true against the current option selections.
                foreach (RevitSolveRoutine solveRoutine in SolveRoutines.Where((sr) => sr.SolvePhase == phase).OrderBy((sr) => sr.SortOrder))
                {
                    // SolveRoutines can have optional rule, if not provided the SolveRoutine will run
                    if (string.IsNullOrEmpty(solveRoutine.Rule) || OptionRule.SolveRule(OptSels, solveRoutine.Rule))
                    {
                        if (solveRoutine.RoutineType == RevitSolveRoutine.SolveRoutineType.DynamoScript)
                        {
                            try
                            {
                                if (solveRoutine.IsRelativePath)
                                {
                                    // This writes the resolved absolute path back onto the routine
                                    // object. A later call still sees IsRelativePath as true, but
                                    // Path.Combine returns the second argument unchanged when it
                                    // is already rooted, so resolving twice gives the same path.
                                    solveRoutine.RoutinePath = Path.GetFullPath(Path.Combine(fiGarbeRen.Directory.FullName, solveRoutine.RoutinePath));
                                }

                                // A nonzero return from the Dynamo run counts as a failure. A
                                // message is added and no exception is raised, so the remaining
                                // routines still run.
                                if (ProjectTools.ExecuteDynamo((uidoc.Application), solveRoutine.RoutinePath) != 0)
                                {
                                    ExtApp.thisApp.sl.Failed = false;
                                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Error executing post-solve Dynamo Solve Routine '" + solveRoutine.RoutinePath + "'"));
                                }
                            }
                            catch (Exception ex)
                            {
                                ExtApp.thisApp.sl.Failed = false;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error executing post-solve Dynamo Solve Routine '" + solveRoutine.RoutinePath + "' : " + ex.Message));
                                Logger.LogError(nameof(ExecuteSolveRoutines), ex);
                            }
                        }
                        else if (solveRoutine.RoutineType == RevitSolveRoutine.SolveRoutineType.ApplicationMacro)
                        {
                            try
                            {
                                MacroManager mm = null;
                                if (solveRoutine.RoutineType == RevitSolveRoutine.SolveRoutineType.ApplicationMacro)
                                {
                                    mm = MacroManager.GetMacroManager(doc.Application);
                                }
                                else
                                {
                                    // https://thebuildingcoder.typepad.com/blog/2019/04/revit-2020-and-the-macro-manager-external-command-crash.html#18
                                    // https://thebuildingcoder.typepad.com/blog/2019/04/revit-2020-and-the-macro-manager-external-command-crash.html#23
                                }
                                // RoutinePath must have the form "Module/Macro". For example,
                                // "Utilities/FixTags" runs macro FixTags in module Utilities, and
                                // any further segments are ignored. A path with no slash makes
                                // index 1 throw, and the catch below reports that as a routine
                                // failure.
                                string modName = solveRoutine.RoutinePath.Split('/')[0];
                                string macroName = solveRoutine.RoutinePath.Split('/')[1];

                                // Only the first module whose name matches exactly is used. If no
                                // module matches, or the macro is not found in it, no failure
                                // message is added for that here.
                                foreach (MacroModule m in mm)
                                {
                                    if (m.Name == modName)
                                    {
                                        m.GetMacro(macroName).Execute();
                                        break;
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                ExtApp.thisApp.sl.Failed = false;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error executing post-solve Macro Solve Routine '" + solveRoutine.RoutinePath + "' : " + ex.Message));
                                Logger.LogError(nameof(ExecuteSolveRoutines), ex);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Cloud models are exported only when a redirected solve file is given. That file, when
        /// present, replaces the document path as the location used for the export.
        /// </summary>
        private static void ExportProjectViews(string lspecfile, Document doc, OptSet ost, List<ViewModel> ExportViews, bool Mirror, RevitProjectFile rpf, FileInfo fiRedirectedSolveFile = null)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExportProjectViews)}");

            if (doc.IsModelInCloud && fiRedirectedSolveFile == null)
            {
                return;
            }

            ProjectSettings ps = GarbeRenXml.GetProjectSettings(lspecfile);

            FileInfo FileInfo = default;
            if (!doc.IsModelInCloud) FileInfo = new FileInfo(doc.PathName);

            if (fiRedirectedSolveFile != null) FileInfo = fiRedirectedSolveFile;

            // get DWGExportOptions settings from settings (if they exist) or just get defaults
            ElementId settingsId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema());
            DWGExportOptions DWGOptions = new DWGExportOptions();
            // Paper-space line scaling applies only when no saved export setting exists. If one is
            // found, the options are replaced entirely by the predefined set named by that
            // element.
            DWGOptions.LineScaling = LineScaling.PaperSpace; // default for GarbeRen exports is CONVERT TO PAPER SPACE

            if (settingsId != null) DWGOptions = DWGExportOptions.GetPredefinedOptions(doc, doc.GetElement(settingsId).Name);

            List<FileModel> copiedFiles = new List<FileModel>();

            FilteredElementCollector collector = new FilteredElementCollector(doc);
            var cats = new List<ElementFilter>()
            {
                new ElementCategoryFilter(BuiltInCategory.OST_Views),
                new ElementCategoryFilter(BuiltInCategory.OST_Sheets)
            };

            collector.WherePasses(new LogicalOrFilter(cats));

            var views = collector.Select(v => (View)v);

            // Use Extension Methods to find all eligible views and convert to list
            var vwEligible = from v in views
                             let dao = ElementDaoFactory.Create(v)
                             let vp = dao.GetEntity(SchemaProvider.ExportViewSchema(dao))
                             where !v.IsTemplate && vp.IsValid()
                             let viewP = dao
                             select viewP.GetElement();


            // Eligibility is checked in two stages. First, the query keeps non-template views that
            // carry a valid export-view schema entity. Then the exporter checks each of those
            // against the option set and the requested view list.
            foreach (var vw in vwEligible)
            {
                View v = (View)vw;

                // first get views to export based on OptionModel parameters
                if (!DwgExporter.IsViewEligibleForExport(v, ost, ExportViews))
                {
                    continue;
                }

                // export only ONE view because apparently the Dwg exporting can't handle multiples :(
                IList<ElementId> exportViews = new List<ElementId>();
                // Each export call is given exactly one view id.
                exportViews.Add(v.Id);

                string dwgName = DwgExporter.GetExportFileName(v, ost, Mirror);
                try
                {
                    // These options are built anew for every view, so each view's export starts
                    // from the saved settings and not from whatever the previous view's export
                    // left in them.
                    DWGExportOptions dynamicDWGOptions = new DWGExportOptions();
                    if (settingsId != null) dynamicDWGOptions = DWGExportOptions.GetPredefinedOptions(doc, doc.GetElement(settingsId).Name);
                    DwgExporter.ProcessExportedView(doc, v, exportViews, dwgName, FileInfo, DWGOptions, rpf, ost, copiedFiles, dynamicDWGOptions);
                }
                catch (Exception ex)
                {
                    // An export error for one view is recorded and logged, and the remaining views
                    // are still exported.
                    ExtApp.thisApp.sl.Failed = true;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error exporting view DWG : " + ex.Message));
                    Logger.LogError(nameof(ExportProjectViews), ex);
                }
            }

            // Links are reloaded once, after all views have been exported, using every file
            // collected in copiedFiles during the loop.
            LinkTools.ReloadCADLinksAfterSolvingProject(doc, lspecfile, ps, copiedFiles);
            // Final cleanup: Delete any remaining PCP files in the Revit project directory
            if (FileInfo != null && FileInfo.Directory != null && FileInfo.Directory.Exists)
            {
                try
                {
                    // The search runs only in the top directory. On Windows the pattern matches
                    // the extension regardless of case.
                    var pcpFiles = FileInfo.Directory.GetFiles("*.PCP");
                    for (int i = 0; i < pcpFiles.Length; i++)
                    {
                        var pcpFile = pcpFiles[i];
                        try
                        {
                            // A file that cannot be deleted is logged and skipped, so the
                            // remaining PCP files are still attempted.
                            pcpFile.Delete();
                        }
                        catch (Exception ex)
                        {
                            Logger.LogDebug($"Could not delete PCP file: {pcpFile.FullName}. Exception: {ex}");
                            Logger.LogWarning(ex);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogDebug($"Could not enumerate PCP files in directory: {FileInfo.Directory.FullName}. Exception: {ex}");
                    Logger.LogWarning(ex);
                }
            }
        }
    }
}
