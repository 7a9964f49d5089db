using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Interop;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Common;
using GarbeRen.Revit.Data;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.RDO_Converter;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Orchestrates the full RDO converter workflow: pick master file, pick source files, open them,
    /// select design options, and convert them into scope-box copies in the master file.
    /// </summary>
    internal class RdoConverterOrchestrator
    {
        private readonly UIApplication _uiapp;

        /// <summary>Step 6 — Open each source document, validate, collect design options, run conversion for each.</summary>
        private void Step6_ConversionLoop(
            Document destDoc,
            List<RdoSourceWorkItem> sourceWorkItems,
            double masterOriginX,
            ref Element? lastScopeBox,
            List<RdoConvertResult> convertResults,
            Dictionary<string, ElementId>? renamedViewMap = null,
            string lspecfile = "")
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6_ConversionLoop)}");
            // ── Step 6: Open each source document, validate, collect design options, run conversion for each ──
            int totalOptions = sourceWorkItems.Sum(w => w.SelectedOptions.Count);
            // The progress window is owned by the Revit main window, so it stays in front of Revit
            // while the loop runs on the same thread.
            var progressWindow = new RdoProgressWindow(totalOptions);
            var interopHelper = new WindowInteropHelper(progressWindow);
            interopHelper.Owner = _uiapp.MainWindowHandle;
            progressWindow.Show();
            int overallOptionIndex = 0;
            // The application-wide IgnoreWarnings flag is saved here and restored in the finally
            // block. It returns to its earlier value even if a conversion throws.
            bool previousIgnoreWarnings = ExtApp.thisApp.IgnoreWarnings;
            ExtApp.thisApp.IgnoreWarnings = true;
            // Shared across all work items and case-insensitive, so an option name written to
            // garberen.xml by an earlier file is seen by later files.
            var xmlSeenOptNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            // Running count of sets placed by earlier files, so each file's sets continue the
            // numbering instead of restarting at 0.
            int globalSetIndex = 0;
            // One set shared by every option in the run. The conversion service records options
            // whose views it has already filled, and later options see those entries.
            var optionsWithMaterializedViews = new HashSet<ElementId>();
            // Accumulates converted option ids across every work item for the single cleanup pass
            // after the loop.
            var allConvertedOptionIds = new List<ElementId>();
            try
            {
                foreach (var workItem in sourceWorkItems)
                {
                    var srcDoc = workItem.SrcDoc;
                    var srcPath = workItem.SrcPath;

                    // Activate source doc to ensure reliable view context for new elements
                    ActivateSourceDoc(srcPath);
                    // Views are synced before any option of this file is converted, so detail
                    // elements find their host views in the master.
                    SyncViewsToMaster(srcDoc, destDoc, srcPath, convertResults);

                    // garberen.xml is written once per file, for all of its selected options,
                    // before any geometry is converted.
                    WriteXmlForWorkItem(srcDoc, destDoc, workItem, xmlSeenOptNames, srcPath, convertResults, lspecfile);

                    // Sets and options arrive sorted by name. That order fixes the set and option
                    // indexes and so the placement of each scope box.
                    var setGroups = BuildSetGroups(srcDoc, workItem.SelectedOptions);
                    int setPlaceableCount = setGroups.Count;

                    // Only the first work item is treated as a facade source and has its plan
                    // views collected. Every later item passes null views, so no facade prefix is
                    // detected for it.
                    var isFirstWorkItem = ReferenceEquals(workItem, sourceWorkItems[0]);
                    List<ViewPlan>? srcPlanViews = isFirstWorkItem
                        ? new FilteredElementCollector(srcDoc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>().Where(v => !v.IsTemplate).ToList()
                        : null;

                    for (int setIdx = 0; setIdx < setGroups.Count; setIdx++)
                    {
                        var (setElementId, setName, options) = setGroups[setIdx];
                        for (int optIdx = 0; optIdx < options.Count; optIdx++)
                        {
                            var selectedOption = options[optIdx];
                            overallOptionIndex++;

                            // This is true only for the last option of the last set of the last
                            // work item in the whole run. Options ending earlier work items get
                            // false.
                            var isLastOptInFile = ReferenceEquals(workItem, sourceWorkItems[^1])
                                && setIdx == setPlaceableCount - 1
                                && optIdx == options.Count - 1;

                            // A new set is made for each option, so ComputeDisplayName sees no
                            // names from earlier options.
                            var nameSeenInSet = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                            string displayName = RdoNamingService.ComputeDisplayName(srcDoc, selectedOption, nameSeenInSet);
                            string expectedCode = RdoNamingService.GenerateCode(
                                RdoNamingService.SanitizeOptionName(displayName));

                            progressWindow.SetOption($"{displayName}  ({setName})  [{Path.GetFileNameWithoutExtension(srcPath)}]", overallOptionIndex);
                            progressWindow.SetStep("Checking…", 0);

                            // Already-converted check
                            var existingResult = RdoScopeBoxManager.CheckAlreadyConverted(destDoc, expectedCode);
                            // An already-converted option is reported with its existing result and
                            // skipped before placement. It takes no row, and an append column's
                            // row count is not advanced. overallOptionIndex has still moved on for
                            // it.
                            if (existingResult is { AlreadyConverted: true })
                            {
                                existingResult.OptionName = selectedOption.Name;
                                existingResult.RevitOptionName = selectedOption.Name;
                                existingResult.SetName = setName;
                                convertResults.Add(existingResult);
                                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6_ConversionLoop)}: " +
                                    $"'{selectedOption.Name}' already converted - skipping.");
                                continue;
                            }

                            Action<string, int> stepCb = (txt, n) => progressWindow.SetStep(txt, n);
                            // isFacadeSource is reset for each option. DetectFacadePrefix may turn
                            // it off for this option only, after which the option is converted as
                            // a non-facade copy.
                            bool isFacadeSource = isFirstWorkItem;
                            string? winningPrefix = DetectFacadePrefix(srcDoc, srcPlanViews, selectedOption, workItem, ref isFacadeSource);

                            // In append mode this call advances the target column's row count as a
                            // side effect, so it must run exactly once per option that is actually
                            // converted.
                            var (setIndex, optionIndex, originX, optionGapFt, fileGapFt) =
                                ComputeOptionPlacement(workItem, globalSetIndex, setIdx, optIdx, masterOriginX, expectedCode);

                            var ctx = BuildConvertContext(
                                srcDoc, destDoc, selectedOption, workItem,
                                displayName, expectedCode,
                                (setIndex, optionIndex, originX, optionGapFt, fileGapFt),
                                isLastOptInFile, isFacadeSource, winningPrefix,
                                stepCb, renamedViewMap, optionsWithMaterializedViews);

                            RunConversion(ctx, destDoc, selectedOption, setName, overallOptionIndex, progressWindow, ref lastScopeBox, convertResults);
                            // The option id is collected only when the conversion succeeded and
                            // the work item asked for originals to be deleted. Post-conversion
                            // cleanup works from these ids.
                            if (ctx.Transform.TargetOptInDestEarly != null && workItem.DeleteOriginals && convertResults[^1].IsSuccess)
                                allConvertedOptionIds.Add(ctx.Transform.TargetOptInDestEarly.Id);
                        }
                    }
                    // Set indexes keep increasing across files even in append mode, although
                    // appended options ignore them.
                    globalSetIndex += setGroups.Count;
                    // For append mode, the next scan already picked up the new columns
                    // from this append — don't advance the origin X externally.
                    if (workItem.AppendToColumn == null)
                        masterOriginX = UpdateMasterOriginX(destDoc, srcPath, masterOriginX, workItem.FileGapFt);

                    // Close the source document only if we opened it during this flow.
                    RdoConverterHelpers.RdoCloseIfNeeded(srcDoc, workItem.NeedsClose);
                }
            }
            finally
            {
                // Runs even if a conversion throws, so the warning flag is restored and the
                // progress window closes before the exception leaves this method.
                ExtApp.thisApp.IgnoreWarnings = previousIgnoreWarnings;
                progressWindow.CloseWindow();
            }

            // ── Post-Conversion Cleanup: Delete Remaining Design Options ──
            bool hasDeletion = sourceWorkItems.Count > 0 && sourceWorkItems.Any(w => w.DeleteOriginals);
            // Cleanup runs once after all files, and only when at least one work item asked for
            // originals to be deleted.
            if (hasDeletion)
            {
                try
                {
                    // Errors are returned as messages rather than thrown. They become a single
                    // summary result, added only when there is something to report.
                    var cleanupErrors = DeleteConvertedDesignOptions(destDoc, allConvertedOptionIds);
                    if (cleanupErrors.Count > 0)
                    {
                        var cleanupResult = new RdoConvertResult
                        {
                            OptionName = "Design Option Cleanup",
                            SetName = "Post-Conversion Cleanup",
                            CleanupErrors = cleanupErrors,
                        };
                        convertResults.Add(cleanupResult);
                    }
                }
                catch (Exception ex)
                {
                    // A cleanup exception is turned into a result entry, so the conversion results
                    // already gathered are still shown.
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6_ConversionLoop)}: Cleanup of remaining design options failed - {ex.Message}");
                    var failResult = new RdoConvertResult
                    {
                        OptionName = "Design Option Cleanup",
                        SetName = "Post-Conversion Cleanup",
                        CleanupErrors = [$"Cleanup failed: {ex.Message}"],
                    };
                    convertResults.Add(failResult);
                }
            }
        }

        // ── Helper: ActivateSourceDoc ────────────────────────────────────────────────

        /// <summary>Activates the source document in Revit UI to ensure reliable view context for new elements.</summary>
        private void ActivateSourceDoc(string srcPath)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ActivateSourceDoc)}");
            try
            {
                // When activation fails, only a warning is logged and the conversion continues
                // with whatever document is active.
                _uiapp.OpenAndActivateDocument(srcPath);
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ActivateSourceDoc)}: Could not activate source doc '{Path.GetFileName(srcPath)}' - {ex.Message}");
            }
        }

        // ── Helper: SyncViewsToMaster ─────────────────────────────────────────────

        /// <summary>
        /// Copies any missing views from the source document into the master so that
        /// detail elements on those views survive conversion instead of being skipped.
        /// </summary>
        private void SyncViewsToMaster(Document srcDoc, Document destDoc, string srcPath, List<RdoConvertResult> convertResults)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(SyncViewsToMaster)}");
            // Runs in its own transaction per source file. A failure rolls back only the view
            // copy, and the option conversions still run.
            using var syncTx = new Transaction(destDoc, "RDO: Copy missing views from source into master");
            var syncFail = syncTx.GetFailureHandlingOptions();
            syncFail.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            syncTx.SetFailureHandlingOptions(syncFail);
            syncTx.Start();
            try
            {
                int copied = RdoConverterService.EnsureViewsInMaster(srcDoc, destDoc);
                syncTx.Commit();
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(SyncViewsToMaster)}: '{Path.GetFileName(srcPath)}' - {copied} views copied into master");
            }
            catch (Exception ex)
            {
                // After the rollback, the user is warned that detail elements on views missing
                // from the master will be skipped. The loop then continues.
                syncTx.RollBack();
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(SyncViewsToMaster)}: failed for '{Path.GetFileName(srcPath)}' - {ex.Message}");
                MessageBox.Show(
                    $"Warning: Could not copy missing views from '{Path.GetFileName(srcPath)}' into the master." +
                    Environment.NewLine + Environment.NewLine +
                    $"Detail elements for views that do not exist in the master will be skipped." +
                    Environment.NewLine + Environment.NewLine +
                    $"Details: {ex.Message}",
                    "GarbeRen - RDO Converter",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
            }
        }

        // ── Helper: WriteXmlForWorkItem ──────────────────────────────────────────────

        /// <summary>Writes garberen.xml entries for the selected design options of a source document.</summary>
        private void WriteXmlForWorkItem(Document srcDoc, Document destDoc, RdoSourceWorkItem workItem,
            HashSet<string> xmlSeenOptNames, string srcPath, List<RdoConvertResult> convertResults, string lspecfile)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(WriteXmlForWorkItem)}");
            string xmlFatal = string.Empty;
            RdoXmlWriterService.WriteToGarbeRenXml(
                srcDoc, destDoc, workItem.SelectedOptions,
                xmlSeenOptNames, ref xmlFatal, lspecfile);
            // An empty message means success. A fatal XML error becomes a result entry named after
            // the file, and the options are still converted.
            if (!string.IsNullOrEmpty(xmlFatal))
            {
                convertResults.Add(new RdoConvertResult
                {
                    OptionName = $"garberen.xml ({Path.GetFileName(srcPath)})",
                    FatalError = xmlFatal,
                });
            }
        }

        // ── Helper: DetectFacadePrefix ───────────────────────────────────────────────

        /// <summary>Detects the facade prefix for the first work item if it is a facade source.</summary>
        private static string? DetectFacadePrefix(Document srcDoc, List<ViewPlan>? srcPlanViews, DesignOption selectedOption, RdoSourceWorkItem workItem, ref bool isFacadeSource)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DetectFacadePrefix)}");
            // Non-facade items and items without a plan view list return null at once, leaving
            // isFacadeSource unchanged.
            if (!isFacadeSource || srcPlanViews == null) return null;
            var winningPrefix = RdoConverterService.DetectFacadeWinningPrefix(
                srcDoc, srcPlanViews, selectedOption.Name,
                null,
                workItem.OptionNameParamName, workItem.PrefixParamName);
            // When every detection strategy fails, the caller's flag is cleared through the ref
            // parameter. The option is then copied with all views, as for a non-facade source.
            if (winningPrefix == null)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(DetectFacadePrefix)}: [{selectedOption.Name}] All prefix auto-detect strategies failed - falling back to non-facade copy (all views)");
                isFacadeSource = false;
            }
            return winningPrefix;
        }

        // ── Helper: ComputeOptionPlacement ───────────────────────────────────────────

        /// <summary>
        /// Computes the set/option index, origin X, and spacing parameters for a design option,
        /// including append-mode adjustments that translate into the selected scope-box column.
        /// </summary>
        /// <param name="workItem">The source work item.</param>
        /// <param name="globalSetIndex">Accumulated set count across earlier source files.</param>
        /// <param name="setIndex">Zero-based set index within this source file.</param>
        /// <param name="optionIndex">Zero-based option index within the set.</param>
        /// <param name="masterOriginX">Running X coordinate at which the next scope box origin starts.</param>
        /// <param name="expectedCode">The option's expected suffix code (for logging only).</param>
        private (int setIndex, int optionIndex, double originX, double optionGapFt, double fileGapFt)
            ComputeOptionPlacement(
                RdoSourceWorkItem workItem,
                int globalSetIndex, int setIndex, int optionIndex,
                double masterOriginX, string expectedCode)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ComputeOptionPlacement)}");
            // Normal mode places sets across files by global index and uses the work item's own
            // option and file gaps.
            int placementSetIndex = globalSetIndex + setIndex;
            int placementOptionIndex = optionIndex;
            double placementOriginX = masterOriginX;
            double optGap = workItem.OptionGapFt;
            double fileGap = workItem.FileGapFt;

            if (workItem.AppendToColumn != null)
            {
                // Append mode — place at the column's X with the next free row.
                // First compute where the column lives in source coordinates.
                var colInfo = workItem.AppendToColumn;

                // The column's XCentre is in the master coordinate space.
                // Compute the delta needed to move scope boxes from source-space to master-space.
                XYZ? sourceIntersect = null;
                if (workItem.ToPlane1 != null && workItem.ToPlane2 != null)
                {
                    sourceIntersect = ProjectTools.GetIntersect(
                        ProjectTools.GetLineFromRefPlane(workItem.ToPlane1),
                        ProjectTools.GetLineFromRefPlane(workItem.ToPlane2));
                }
                // Without both To planes the source origin is taken as X 0, so the scope boxes are
                // offset by the full column centre.
                double sourceOriginX = sourceIntersect?.X ?? 0.0;

                // Offset the origin so the scope boxes land on the column's X centre.
                placementOriginX = colInfo.XCentre - sourceOriginX;

                // From here on, the master's column metrics replace the work item's own gap
                // settings. The file gap becomes 0 because the option joins an existing column and
                // does not start a new one.
                placementSetIndex = 0;
                // Appended options always use set index 0. The row is the column's current count,
                // so a column holding 3 boxes receives the new option at row index 3.
                placementOptionIndex = colInfo.RowCount;
                optGap = colInfo.OptionGapFt;
                fileGap = 0.0;

                // Update the column's row count for the NEXT append operation
                colInfo.RowCount = colInfo.RowCount + 1;
                // The column's X centre is in master space and the To-plane intersection is in
                // source space. With XCentre 500 and an intersection at X 20, the origin is 480 so
                // the boxes land on the column. RowCount on the shared column object has just been
                // advanced, so a second option appended to the same column in this run takes the
                // next row.
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ComputeOptionPlacement)}: Append '{expectedCode}' to column '{colInfo.DisplayLabel}', " +
                               $"originX={placementOriginX:F1}, optionIndex={placementOptionIndex}, optGap={optGap:F1}");
            }

            return (placementSetIndex, placementOptionIndex, placementOriginX, optGap, fileGap);
        }

        // ── Helper: BuildConvertContext ──────────────────────────────────────────────

        /// <summary>Builds a fully-populated RdoConvertContext for the current design option.</summary>
        private static RdoConvertContext BuildConvertContext(
            Document srcDoc, Document destDoc,
            DesignOption selectedOption, RdoSourceWorkItem workItem,
            string displayName, string expectedCode, (int setIndex, int optionIndex, double originX, double optionGapFt, double fileGapFt) placement,
            bool isLastOpt, bool isFacadeSource, string? winningPrefix,
            Action<string, int> stepCb, Dictionary<string, ElementId>? renamedViewMap,
            HashSet<ElementId> elevViewsAlreadyPopulated)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(BuildConvertContext)}");
            // A null IncludeMMByOptionId means no option of this work item includes MM elements.
            bool includeMM = workItem.IncludeMMByOptionId != null && workItem.IncludeMMByOptionId.Contains(selectedOption.Id);
            var ctx = new RdoConvertContext
            {
                Inputs = new ConversionInputs
                {
                    Doc = srcDoc,
                    DestDoc = destDoc,
                    TargetOption = selectedOption,
                    ToPlane1 = workItem.ToPlane1,
                    ToPlane2 = workItem.ToPlane2,
                    DisplayName = displayName,
                    SetIndex = placement.setIndex,
                    OptionIndex = placement.optionIndex,
                    DeleteOriginals = workItem.DeleteOriginals,
                    ExpectedCode = expectedCode,
                    StepCallback = stepCb,
                    IsLastOption = isLastOpt,
                    MasterOriginX = placement.originX,
                    IsFacadeSource = isFacadeSource,
                    RenamedViewMap = renamedViewMap,
                    IncludeMMForThisOption = includeMM,
                    FacadeWinningPrefix = winningPrefix,
                    OptionGapFt = placement.optionGapFt,
                    FileGapFt = placement.fileGapFt,
                    ElevViewsAlreadyPopulated = elevViewsAlreadyPopulated
                }
            };
            return ctx;
        }

        // ── Helper: RunConversion ────────────────────────────────────────────────────

        /// <summary>Runs the conversion for a design option, handling MM highlighting and result tracking.</summary>
        private void RunConversion(
            RdoConvertContext ctx,
            Document destDoc,
            DesignOption selectedOption,
            string setName, int overallOptionIndex,
            RdoProgressWindow progressWindow,
            ref Element? lastScopeBox,
            List<RdoConvertResult> convertResults)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(RunConversion)}");
            // The timing covers only the conversion call, not the MM highlighting below.
            var stopwatch = Stopwatch.StartNew();
            var convertResult = RdoConverterService.ConvertDesignOption(ctx);
            stopwatch.Stop();
            convertResult.ElapsedTime = stopwatch.Elapsed;
            convertResult.SetName = setName;
            progressWindow.CompleteOption(overallOptionIndex);
            // Highlighting runs whenever MM elements were copied, even if the conversion then
            // reported a failure.
            if (convertResult.CopiedMMIds.Count > 0)
                Step6c_HighlightMMElements(destDoc, convertResult.CopiedMMIds, selectedOption.Name, convertResult.CopiedMMGroupId);
            // lastScopeBox changes only on success, so it holds the scope box of the last option
            // that converted.
            if (convertResult.IsSuccess)
            {
                lastScopeBox = convertResult.ScopeBox;
            }
            else
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(RunConversion)}: ConvertDesignOption failed for '{selectedOption.Name}' - {convertResult.FatalError}");
            }
            convertResults.Add(convertResult);
        }

        /// <summary>Builds the ordered list of (set element id, set name, options) groups.</summary>
        private List<(ElementId? SetId, string SetName, List<DesignOption> Options)> BuildSetGroups(Document srcDoc, List<DesignOption> selectedOptions)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(BuildSetGroups)}");
            List<(ElementId? SetId, string SetName, List<DesignOption> Options)> result;
            var setGroups = new List<(ElementId? SetId, string SetName, List<DesignOption> Options)>();
            foreach (var opt in selectedOptions)
            {
                // A missing set parameter gives InvalidElementId, and such options are grouped
                // under "Unknown Set".
                var setElemIdParam = opt.get_Parameter(BuiltInParameter.OPTION_SET_ID);
                var setElemId = setElemIdParam?.AsElementId() ?? ElementId.InvalidElementId;
                // FirstOrDefault on a list of value tuples returns a default tuple when no group
                // matches, and its Options field is then null. The null check below depends on
                // that. ElementId equality compares values, so options whose set parameter is
                // missing all land in one InvalidElementId group.
                var existing = setGroups.FirstOrDefault(g => g.SetId == setElemId);
                // The tuple is a copy, but Options is a reference to the same List stored in
                // setGroups, so adding through the copy updates the stored group.
                if (existing.Options != null)
                {
                    existing.Options!.Add(opt);
                }
                else
                {
                    string setName = "Unknown Set";
                    // The set name comes from the source document. If the set element cannot be
                    // found, the name stays "Unknown Set".
                    if (setElemId != null && setElemId != ElementId.InvalidElementId)
                    {
                        var setElem = srcDoc.GetElement(setElemId);
                        if (setElem != null)
                            setName = setElem.Name;
                    }
                    setGroups.Add((SetId: setElemId, SetName: setName, Options: new List<DesignOption> { opt }));
                }
            }
            // Sets are ordered by name with an ordinal, case-insensitive compare, so "set a" comes
            // before "Set B" whatever their order in the selection.
            setGroups = [.. setGroups.OrderBy(g => g.SetName, StringComparer.OrdinalIgnoreCase)];
            // Options within each set are ordered the same way, which fixes each option's row
            // index.
            foreach (var group in setGroups)
                group.Options.Sort((a, b) => string.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase));
            result = setGroups;
            return result;
        }

        /// <summary>
        /// After conversion, reads the updated scope-box extents from the master to find the
        /// next free X position for a subsequent file (existing elements + gap).
        /// Called after each source file; the subsequent file uses this as its starting origin.
        /// </summary>
        private double UpdateMasterOriginX(Document destDoc, string srcPath, double currentOriginX, double fileGapFt)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdateMasterOriginX)}");
            // Skip origin update for append mode (fileGap == 0) — the next file's scan
            // will detect the new column from the appended option and compute its own offset.
            if (!double.IsNaN(fileGapFt) && fileGapFt == 0)
            {
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdateMasterOriginX)}: Append mode - keeping origin X = {currentOriginX:F1} ft after '{Path.GetFileName(srcPath)}'");
                return currentOriginX;
            }

            // The scan covers every scope box in the master, not only those from this file, so the
            // next file always starts right of everything placed so far.
            var allScopeBoxes = new FilteredElementCollector(destDoc)
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .WhereElementIsNotElementType()
                .ToList();

            // Boxes without a bounding box are ignored when finding the rightmost edge.
            double maxBBoxX = double.MinValue;
            foreach (var sb in allScopeBoxes)
            {
                var bbox = sb.get_BoundingBox(null);
                if (bbox != null && bbox.Max.X > maxBBoxX)
                    maxBBoxX = bbox.Max.X;
            }

            // MinValue is left only when no scope box had a bounding box. The current origin is
            // then kept unchanged.
            if (maxBBoxX > double.MinValue)
            {
                // A file gap that is NaN, zero or negative falls back to 300 ft. Zero is handled
                // by the early return above, so it never reaches this fallback.
                double gap = !double.IsNaN(fileGapFt) && fileGapFt > 0 ? fileGapFt : 300.0;
                // The next file starts one gap to the right of the rightmost scope box edge in the
                // whole master. With a maximum X of 120 ft and a 300 ft gap, the next origin is
                // 420 ft.
                double newOriginX = maxBBoxX + gap;
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdateMasterOriginX)}: After '{Path.GetFileName(srcPath)}' max X = {maxBBoxX:F1} ft, next origin X = {newOriginX:F1} ft (gap={gap:F1})");
                return newOriginX;
            }
            return currentOriginX;  // No bbox data; keep current offset
        }

        /// <summary>Step 6b — Expand view crop boxes so converted elements aren't clipped.</summary>
        private void Step6b_ExpandCropBoxes(Document destDoc)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6b_ExpandCropBoxes)}");
            try
            {
                // Get all scope boxes in master to determine overall extent
                var allScopeBoxes = new FilteredElementCollector(destDoc)
                    .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                    .WhereElementIsNotElementType()
                    .ToList();

                // Nothing is changed when the master has no scope boxes.
                if (allScopeBoxes.Count == 0) return;

                // Calculate bounding box of all scope boxes
                double minX = double.MaxValue, minY = double.MaxValue;
                // The extent spans all scope boxes in all three axes. Boxes without a bounding box
                // are skipped.
                double maxX = double.MinValue, maxY = double.MinValue;
                double minZ = double.MaxValue, maxZ = double.MinValue;

                foreach (var sb in allScopeBoxes)
                {
                    var bbox = sb.get_BoundingBox(null);
                    if (bbox == null)
                        continue;
                    if (bbox.Min.X < minX) minX = bbox.Min.X;
                    if (bbox.Min.Y < minY) minY = bbox.Min.Y;
                    if (bbox.Min.Z < minZ) minZ = bbox.Min.Z;
                    if (bbox.Max.X > maxX) maxX = bbox.Max.X;
                    if (bbox.Max.Y > maxY) maxY = bbox.Max.Y;
                    if (bbox.Max.Z > maxZ) maxZ = bbox.Max.Z;
                }

                // Add margin around extent
                double margin = 50.0;
                // A 50 ft margin is added on every side. Boxes spanning X 0 to 800 give a crop box
                // from X -50 to 850.
                XYZ cropMin = new XYZ(minX - margin, minY - margin, minZ - margin);
                XYZ cropMax = new XYZ(maxX + margin, maxY + margin, maxZ + margin);

                // Update all plan view crop boxes, removing the per-view
                // scope box crop region so the expanded crop box is actually effective.
                var planViews = new FilteredElementCollector(destDoc)
                    .OfClass(typeof(ViewPlan))
                    .Cast<ViewPlan>()
                    .Where(vp => vp != null && vp.IsValidObject && !vp.IsTemplate)
                    .ToList();

                // Returns before any transaction is opened when there is no non-template plan
                // view.
                if (planViews.Count == 0)
                    return;
                using var cropTx = new Transaction(destDoc, "RDO: Expand view crop boxes");

                var cropFail = cropTx.GetFailureHandlingOptions();
                cropFail.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                cropTx.SetFailureHandlingOptions(cropFail);
                cropTx.Start();
                try
                {
                    int sbClearedCount = 0, cropExpandedCount = 0;

                    // Each view is updated inside its own try in the callee, so one view that
                    // fails does not roll back the rest of the transaction.
                    foreach (var vp in planViews)
                        UpdatePlanViewCropBox(vp, cropMin, cropMax, ref sbClearedCount, ref cropExpandedCount);

                    cropTx.Commit();
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6b_ExpandCropBoxes)}: uncropped {planViews.Count} plan view(s): cleared scope box crop on {sbClearedCount}, expanded+deactivated crop box on {cropExpandedCount}");
                }
                catch (Exception txnEx)
                {
                    cropTx.RollBack();
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6b_ExpandCropBoxes)}: View crop box expansion failed - {txnEx.Message}");
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6b_ExpandCropBoxes)}: View crop box expansion outer error - {ex.Message}");
            }
        }

        /// <summary>
        /// Clears the scope box crop of a plan view, sets its crop box to the given extent
        /// and then deactivates and hides the crop box. Must be called inside an active transaction.
        /// </summary>
        private void UpdatePlanViewCropBox(ViewPlan vp, XYZ cropMin, XYZ cropMax, ref int sbClearedCount, ref int cropExpandedCount)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdatePlanViewCropBox)}");
            try
            {
                // 1. Clear the per-view scope box **crop region** param.
                var sbParam = vp.get_Parameter(BuiltInParameter.VIEWER_VOLUME_OF_INTEREST_CROP);
                // A view with no scope box assigned is left as is and is not counted.
                if (sbParam != null && sbParam.AsElementId() != ElementId.InvalidElementId)
                {
                    try
                    {
                        // Failing to clear the scope box is logged at info level. The crop box is
                        // still expanded afterwards.
                        sbParam.Set(ElementId.InvalidElementId);
                        sbClearedCount++;
                    }
                    catch (Exception clearEx)
                    {
                        Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdatePlanViewCropBox)}: Could not clear scope box crop param on viewport '{vp.Name}' - {clearEx.Message}");
                    }
                }

                // 2. Set the crop box to the master-wide bbox, then deactivate the
                //    crop box itself. This makes all converted elements visible
                //    regardless of where they sit relative to the original view's
                //    crop box.
                var bbox = new BoundingBoxXYZ { Min = cropMin, Max = cropMax };
                // The crop box is switched on before the extent is assigned and switched off
                // after. The view then keeps the master-wide extent, but clipping is off and the
                // box is hidden.
                vp.CropBoxActive = true;
                vp.CropBox = bbox;
                vp.CropBoxActive = false;
                vp.CropBoxVisible = false;
                cropExpandedCount++;
            }
            catch (Exception viewEx)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdatePlanViewCropBox)}: Could not update view '{vp.Name}' - {viewEx.Message}");
            }
        }

        /// <summary>
        /// Step 6c — Apply red override to MM elements across all target views in the master.
        /// Uses solid red surface fill + projection lines + cut lines.
        /// </summary>
        private void Step6c_HighlightMMElements(Document destDoc, List<ElementId> mmIds, string optionName, ElementId? mmGroupId = null)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}");
            // Null or empty input is a no-op, and no transaction is opened.
            if (mmIds == null || mmIds.Count == 0) return;

            try
            {
                // Build red fill + red line override
                var redColor = new Color(255, 0, 0);
                // Without a solid fill pattern only the line colours are overridden. Surfaces and
                // cuts keep their normal fill.
                var solidFill = new FilteredElementCollector(destDoc)
                    .OfClass(typeof(FillPatternElement))
                    .Cast<FillPatternElement>()
                    .FirstOrDefault(fpe => fpe.GetFillPattern().IsSolidFill);
                var redOverride = new OverrideGraphicSettings();
                if (solidFill != null)
                {
                    redOverride = redOverride
                        .SetSurfaceForegroundPatternId(solidFill.Id)
                        .SetSurfaceForegroundPatternColor(redColor)
                        .SetCutForegroundPatternId(solidFill.Id)
                        .SetCutForegroundPatternColor(redColor);
                }
                // Halftone is switched off so that the red is not drawn faded in views where the
                // element was set to halftone.
                redOverride = redOverride
                    .SetProjectionLineColor(redColor)
                    .SetCutLineColor(redColor)
                    .SetHalftone(false);

                // Apply to all non-template plan views + {3D}
                var targetViews = CollectHighlightTargetViews(destDoc);
                // No transaction is opened when there are no target views.
                if (targetViews.Count == 0)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: no target views found for MM highlight");
                    return;
                }

                // Expand to include any elements hosted on the MM elements (wall-hosted windows, etc).
                // These are stored in a separate List so we can log the breakdown, then combined into a single master set.
                var hostedIds = new List<ElementId>();
                // The returned list holds the direct MM ids plus the hosted ones. hostedIds
                // carries only the additions, for the log breakdown.
                var allToHighlight = ExpandWithHostedElements(destDoc, mmIds, optionName, ref hostedIds);

                int overridesSet = 0;
                using (Transaction highlightTx = new Transaction(destDoc, $"RDO: Highlight MM elements for {optionName}"))
                {
                    highlightTx.Start();
                    var fail = highlightTx.GetFailureHandlingOptions();
                    fail.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                    highlightTx.SetFailureHandlingOptions(fail);
                    try
                    {
                        foreach (var view in targetViews)
                        {
                            // Views that do not allow graphic overrides are skipped completely,
                            // including the group override.
                            if (!view.AreGraphicsOverridesAllowed())
                                continue;
                            foreach (var elemId in allToHighlight)
                            {
                                try
                                {
                                    // A failed override on one element in one view is logged, and
                                    // the remaining elements and views are still processed.
                                    view.SetElementOverrides(elemId, redOverride);
                                    overridesSet++;
                                }
                                catch (Exception ex)
                                {
                                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: skipped override for element Id={elemId.Value} in view '{view.Name}' - {ex.Message}");
                                }
                            }

                            // Also override the source MM Model Group itself (when present) — its outer
                            // projection boundary is the group's footprint and is otherwise still drawn in
                            // the group's default colour, even after the group members are highlighted red.
                            if (mmGroupId != null && mmGroupId != ElementId.InvalidElementId)
                            {
                                try
                                {
                                    view.SetElementOverrides(mmGroupId, redOverride);
                                    overridesSet++;
                                }
                                catch (Exception ex)
                                {
                                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: skipped group override for Id={mmGroupId.Value} in view '{view.Name}' - {ex.Message}");
                                }
                            }
                        }

                        highlightTx.Commit();
                        var groupSummary = mmGroupId != null && mmGroupId != ElementId.InvalidElementId
                            ? $" (group Id={mmGroupId.Value})"
                            : "";
                        Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: applied red highlight to {allToHighlight.Count} MM elements ({mmIds.Count} direct + {hostedIds.Count} hosted) across {targetViews.Count} views ({overridesSet} overrides set) for '{optionName}'{groupSummary}");
                    }
                    catch (Exception ex)
                    {
                        highlightTx.RollBack();
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: highlight transaction failed for '{optionName}' - {ex.Message}");
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: unexpected error highlighting MM elements for '{optionName}' - {ex.Message}");
            }
        }

        /// <summary>
        /// Collects views where the red highlight should be applied: every non-template plan view,
        /// plus the {3D} default 3D view (by name; falls back to the first non-template 3D view).
        /// </summary>
        private static List<View> CollectHighlightTargetViews(Document destDoc)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(CollectHighlightTargetViews)}");
            var targetViews = new List<View>();

            // Every non-template plan view in the master receives the highlight, not just views
            // tied to this option.
            foreach (ViewPlan vp in new FilteredElementCollector(destDoc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>())
            {
                if (vp != null && vp.IsValidObject && !vp.IsTemplate)
                    targetViews.Add(vp);
            }

            // The 3D view is matched by its name "{3D}", ignoring case.
            var default3D = new FilteredElementCollector(destDoc)
                .OfClass(typeof(View3D))
                .Cast<View3D>()
                .FirstOrDefault(v => !v.IsTemplate && string.Equals(v.Name, "{3D}", StringComparison.OrdinalIgnoreCase));
            if (default3D == null)
            {
                // Fallback: the first non-template 3D view in collector order. If there is none,
                // only plan views are returned.
                default3D = new FilteredElementCollector(destDoc)
                    .OfClass(typeof(View3D))
                    .Cast<View3D>()
                    .FirstOrDefault(v => !v.IsTemplate);
            }
            if (default3D != null)
                targetViews.Add(default3D);

            return targetViews;
        }

        /// <summary>
        /// Collects elements hosted on the MM provider elements (wall-hosted windows/doors, mullions, etc.)
        /// so Step 6c can override them along with the direct MM provider instances. Returns the master list
        /// sent to Step 6c; populates <paramref name="hostedIds"/> with just the hosted addition for logging.
        /// </summary>
        private static List<ElementId> ExpandWithHostedElements(
            Document destDoc,
            List<ElementId> mmIds,
            string optionName,
            ref List<ElementId> hostedIds)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ExpandWithHostedElements)}");
            // Seeded with the direct MM ids, so hosted instances that are MM elements themselves
            // are not counted twice.
            var mmLookup = new HashSet<ElementId>(mmIds);
            // Reset here, so the caller's list always describes only this call.
            hostedIds = [];
            try
            {
                foreach (var fi in new FilteredElementCollector(destDoc)
                    .OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>())
                {
                    if (fi == null || !fi.IsValidObject) continue;

                    // An instance qualifies either because its host is in the set or because its
                    // nested parent is in the set. It is added at most once.
                    var host = fi.Host;
                    if (host != null && mmLookup.Contains(host.Id))
                    {
                        if (mmLookup.Contains(fi.Id)) continue;
                        hostedIds.Add(fi.Id);
                        mmLookup.Add(fi.Id);
                        continue;
                    }

                    // Nested family instances are reached through their SuperComponent when they
                    // have no MM host.
                    var super = fi.SuperComponent as FamilyInstance;
                    if (super != null && mmLookup.Contains(super.Id))
                    {
                        if (mmLookup.Contains(fi.Id)) continue;
                        hostedIds.Add(fi.Id);
                        mmLookup.Add(fi.Id);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ExpandWithHostedElements)}: error collecting hosted elements - {ex.Message}");
            }

            if (hostedIds.Count > 0)
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ExpandWithHostedElements)}: found {hostedIds.Count} hosted elements (windows, doors, etc.) on MM hosts for '{optionName}'");

            // On a scan error the ids gathered so far are still returned, so the direct MM ids are
            // always included.
            return [.. mmLookup];
        }

        // ── Post-Conversion Design Option Cleanup ───────────────────────────────────

        /// <summary>
        /// Deletes the design options that were converted during this run.
        /// Collects ElementIds directly from the destination document, then deletes
        /// design options and whole design option sets.
        /// </summary>
        /// <param name="destDoc">The master/destination document.</param>
        /// <param name="convertedOptionIds">ElementIds of design options already converted to scope boxes.</param>
        /// <returns>List of cleanup errors (empty if fully successful).</returns>
        private static List<string> DeleteConvertedDesignOptions(
            Document destDoc,
            List<ElementId> convertedOptionIds)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteConvertedDesignOptions)}");
            List<string> cleanupErrors = [];
            // Null or empty input means nothing was converted this run. The returned list is
            // empty, which callers read as no errors.
            if (convertedOptionIds == null || convertedOptionIds.Count == 0)
            {
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteConvertedDesignOptions)}: No converted design options to delete");
                return cleanupErrors;
            }

            // The converted ids come from the master, so only options that this run placed in the
            // master can match.
            var convertedSet = new HashSet<ElementId>(convertedOptionIds);

            // ── Collect ALL design options in destDoc and group by parent set ──
            var allOptionsBySet = new Dictionary<ElementId, List<ElementId>>();
            foreach (Element elem in new FilteredElementCollector(destDoc)
                .OfClass(typeof(DesignOption)))
            {
                var setParam = elem.get_Parameter(BuiltInParameter.OPTION_SET_ID);
                if (setParam == null) continue;
                var setId = setParam.AsElementId();
                // Options with no set parameter, or with an invalid set id, belong to no set and
                // are never deleted here.
                if (setId == ElementId.InvalidElementId)
                    continue; // Not part of a set

                // Groups every design option in the master by its owning set. The comparison with
                // convertedSet below decides what is deleted.
                if (!allOptionsBySet.ContainsKey(setId))
                    allOptionsBySet[setId] = [];
                allOptionsBySet[setId].Add(elem.Id);
            }

            // ── Scoping gate ───────────────────────────────────────────────────────
            // Never delete a design option that wasn't part of our conversion.
            // A DO set may legitimately contain non-converted options. Those belong to
            // the user and stay untouched. Sets with no converted members are skipped.
            var optionsToDelete = new List<ElementId>();
            var setsToDelete = new HashSet<ElementId>();
            foreach (var kvp in allOptionsBySet)
            {
                var optionIds = kvp.Value;

                // Only consider options we actually converted to scope boxes. Everything else stays untouched.
                var convertedOptions = optionIds.Where(id => convertedSet.Contains(id)).ToList();
                // A set with no converted options is never touched, even though it was collected
                // above.
                if (convertedOptions.Count == 0)
                    continue;

                // When every option in a set was converted, the whole set is queued and its
                // options are not listed one by one. Deleting the set then removes them together.
                if (convertedOptions.Count == optionIds.Count)
                {
                    setsToDelete.Add(kvp.Key); // Entire set was converted — nothing to preserve.
                    continue;
                }

                // Mixed set - delete only the converted options, leaving the rest.
                // The primary option can't be deleted while other options remain in its set,
                // so it is kept and reported.
                foreach (var optId in convertedOptions)
                {
                    if (destDoc.GetElement(optId) is not DesignOption opt)
                        continue;
                    // In a mixed set the primary option cannot be deleted while other options
                    // remain in the set. It is kept, and the reason is added to the returned
                    // errors instead of being thrown.
                    if (opt.IsPrimary)
                    {
                        cleanupErrors.Add(
                            $"Kept converted primary option '{opt.Name}' — Revit does not allow deleting the primary option while other options remain in its set.");
                        continue;
                    }

                    optionsToDelete.Add(optId);
                }
            }

            if (optionsToDelete.Count == 0 && setsToDelete.Count == 0)
            {
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteConvertedDesignOptions)}: Nothing to delete after scoping to converted options");
                return cleanupErrors;
            }

            // ── Delete everything in one transaction ──
            DeleteCollectedDesignOptionData(destDoc, [], optionsToDelete, setsToDelete, cleanupErrors);

            return cleanupErrors;
        }

        /// <summary>
        /// Core deletion logic for design option data using direct doc.Delete() calls.
        /// Elements deleted first, then options, then sets.
        /// </summary>
        private static void DeleteCollectedDesignOptionData(
            Document destDoc,
            List<ElementId> elemsToDelete,
            List<ElementId> optionsToDelete,
            HashSet<ElementId> setsToDelete,
            List<string> cleanupErrors)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteCollectedDesignOptionData)}");
            using var cleanupTrans = new Transaction(destDoc, "RDO: Delete remaining Design Options");
            cleanupTrans.Start();

            var fail = cleanupTrans.GetFailureHandlingOptions();
            fail.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            // Failures are cleared if the transaction is rolled back, so a rollback from the outer
            // catch is not followed by failure messages.
            fail.SetClearAfterRollback(true);
            cleanupTrans.SetFailureHandlingOptions(fail);

            try
            {
                // Each of the three delete batches has its own try. A failing batch records an
                // error and the later batches still run in the same transaction, which is then
                // committed.
                if (elemsToDelete.Count > 0)
                {
                    try
                    {
                        destDoc.Delete(elemsToDelete);
                    }
                    catch (Exception ex)
                    {
                        string msg = $"Failed to delete {elemsToDelete.Count} elements: {ex.Message}";
                        cleanupErrors.Add(msg);
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: {msg}");
                    }
                }

                if (optionsToDelete.Count > 0)
                {
                    try
                    {
                        destDoc.Delete(optionsToDelete);
                    }
                    catch (Exception ex)
                    {
                        string msg = $"Failed to delete {optionsToDelete.Count} design options: {ex.Message}";
                        cleanupErrors.Add(msg);
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: {msg}");
                    }
                }

                if (setsToDelete.Count > 0)
                {
                    try
                    {
                        destDoc.Delete(setsToDelete.ToList());
                    }
                    catch (Exception ex)
                    {
                        string msg = $"Failed to delete {setsToDelete.Count} design option sets: {ex.Message}";
                        cleanupErrors.Add(msg);
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: {msg}");
                    }
                }

                // The commit runs even when some batches failed. Whatever deleted successfully is
                // kept, and the failures are reported only through cleanupErrors.
                cleanupTrans.Commit();
                if (cleanupErrors.Count > 0)
                {
                    string combinedErrors = string.Join(Environment.NewLine, cleanupErrors);
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: Cleanup completed with errors:{Environment.NewLine}{combinedErrors}");
                }
                else
                {
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: Deleted {elemsToDelete.Count} elements, {optionsToDelete.Count} design options, and {setsToDelete.Count} design option sets");
                }
            }
            catch (Exception ex)
            {
                cleanupTrans.RollBack();
                string msg = $"Transaction failed - {ex.Message}";
                cleanupErrors.Add(msg);
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: {msg}");
            }
        }

        /// <summary>
        /// Saves the master back to disk, overwriting the existing file.
        /// Workshared documents are saved as central.
        /// </summary>
        private void Step7_SaveMaster(Document destDoc, string masterPath)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7_SaveMaster)}");
            try
            {
                // Overwrites the master path in place.
                var saveAsOpts = new SaveAsOptions { OverwriteExistingFile = true };
                // A workshared master is saved as central, so the file on disk becomes a central
                // model again.
                if (destDoc.IsWorkshared)
                {
                    var wsOpts = new WorksharingSaveAsOptions { SaveAsCentral = true };
                    saveAsOpts.SetWorksharingOptions(wsOpts);
                }

                destDoc.SaveAs(masterPath, saveAsOpts);
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7_SaveMaster)}: Master saved locally to {masterPath}");
            }
            catch (Exception ex)
            {
                // A failed save is logged and rethrown, so later steps, including the cloud
                // publish, do not run against the master path.
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7_SaveMaster)}: Could not save master - {ex.Message}");
                throw;
            }
        }

        /// <summary>Step 7c — Register the master file as a RevitProjectFiles entry in garberen.xml.</summary>
        private void Step7c_RegisterMasterProjectFile(Document destDoc)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7c_RegisterMasterProjectFile)}");
            try
            {
                // An empty result means the garberen.xml path could not be resolved, and
                // registration is skipped.
                var masterGarberen = GarbeRenDefaults.GetGarbeRenXML(destDoc);
                if (string.IsNullOrEmpty(masterGarberen))
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7c_RegisterMasterProjectFile)}: could not resolve garberen.xml path; skipping project file registration.");
                    return;
                }

                string projectFileName;
                // The registered name is the document title for cloud models, the central file
                // stem for workshared files, and the local file stem otherwise.
                if (destDoc.IsModelInCloud)
                    projectFileName = destDoc.Title;
                else if (destDoc.IsWorkshared)
                {
                    var cloudPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(destDoc.GetWorksharingCentralModelPath());
                    projectFileName = Path.GetFileNameWithoutExtension(cloudPath);
                }
                else
                    projectFileName = Path.GetFileNameWithoutExtension(destDoc.PathName);

                var existing = GarbeRenXml.GetRevitProjectFiles(masterGarberen);
                // Registration happens only once per name, compared case-insensitively. A later
                // run with the same master leaves the existing entry unchanged.
                if (existing != null && existing.Any(f => string.Equals(f.FileName, projectFileName, StringComparison.OrdinalIgnoreCase)))
                {
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7c_RegisterMasterProjectFile)}: project file '{projectFileName}' already registered in garberen.xml.");
                }
                else
                {
                    RevitProjectFile newProjectFile;
                    // Only cloud models carry project, folder and model identifiers in the entry.
                    // Local masters get the same basic fields with a new GUID.
                    if (destDoc.IsModelInCloud)
                    {
                        newProjectFile = new RevitProjectFile(
                            "",
                            projectFileName,
                            "",
                            "",
                            false,
                            Guid.NewGuid().ToString(),
                            destDoc.GetProjectId(),
                            destDoc.GetCloudFolderId(false),
                            destDoc.GetCloudModelPath().GetProjectGUID().ToString(),
                            destDoc.GetCloudModelPath().GetModelGUID().ToString()
                        );
                    }
                    else
                    {
                        newProjectFile = new RevitProjectFile(
                            "",
                            projectFileName,
                            "",
                            "",
                            false,
                            Guid.NewGuid().ToString()
                        );
                    }

                    SettingTools.AddProjectFile(masterGarberen, newProjectFile);
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7c_RegisterMasterProjectFile)}: registered master '{projectFileName}' as a project file in garberen.xml (cloud={destDoc.IsModelInCloud}).");
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7c_RegisterMasterProjectFile)}: could not register master project file - {ex.Message}");
            }
        }

        /// <summary>Step 7b — Upload master to ACC cloud folder.</summary>
        private void Step7b_PublishToCloud(Document destDoc, string masterPath, APSFolder masterCloudFolder)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}");
            // Upload is the slowest step; show its own non-modal progress window.
            var uploadProgress = new RdoProgressWindow(1);
            var uploadInterop = new WindowInteropHelper(uploadProgress);
            uploadInterop.Owner = _uiapp.MainWindowHandle;
            uploadProgress.Show();
            uploadProgress.SetOption($"Publishing master to ACC: {Path.GetFileNameWithoutExtension(masterPath)}", 1);
            uploadProgress.SetStep("Uploading to ACC…", 0);

            // Closed in the finally block if the upload returned a document, whatever the outcome.
            Document? cloudSingleDoc = null;
            try
            {
                // Close the master first so the cloud upload can open the saved file.
                try { destDoc.Close(false); } catch (Exception closeEx)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}: Could not close detached master before cloud upload - {closeEx.Message}");
                }

                // Uploads the file saved at masterPath, not the in-memory document, so the Step 7
                // save must have run first.
                cloudSingleDoc = SolveTools.SaveAsCloudModel(
                    new FileInfo(masterPath),
                    masterCloudFolder.HubId,
                    masterCloudFolder.ProjectId,
                    masterCloudFolder.Id,
                    _uiapp);
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}: Master published to ACC successfully.");
                uploadProgress.CompleteOption(1);

                // Upload garberen.xml to ACC alongside the master.
                try { UploadGarberenXmlToCloud(masterPath, masterCloudFolder); }
                catch (Exception xmlEx)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}: Could not upload garberen.xml to ACC - {xmlEx.Message}");
                }
            }
            catch (Exception cloudEx)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}: Could not publish master to ACC - {cloudEx.Message}");
                MessageBox.Show(
                    $"The master was saved locally but could not be published to ACC:" +
                    $"{Environment.NewLine}{Environment.NewLine}{cloudEx.Message}",
                    "GarbeRen - RDO Converter",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
            }
            finally
            {
                uploadProgress.CloseWindow();
                if (cloudSingleDoc != null)
                {
                    try { cloudSingleDoc.Close(false); } catch (Exception closeEx)
                    {
                        Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}: Could not close cloud document during upload cleanup - {closeEx.Message}");
                    }
                }
            }
        }

        /// <summary>
        /// Uploads the garberen.xml file co-located with the master to its ACC project folder,
        /// replacing the cloud version so cloud and local state stay in sync after conversion.
        /// </summary>
        private void UploadGarberenXmlToCloud(string masterPath, APSFolder masterCloudFolder)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(UploadGarberenXmlToCloud)}");
            // garberen.xml is expected in the same folder as the master file.
            string masterDir = Path.GetDirectoryName(masterPath)!;
            string localXmlPath = Path.Combine(masterDir, "garberen.xml");
            // A missing XML file is not an error. The upload is skipped with an info log.
            if (!File.Exists(localXmlPath))
            {
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(UploadGarberenXmlToCloud)}: garberen.xml not found at {localXmlPath}; skipping upload.");
                return;
            }

            try
            {
                APSProject? apsProject = APSTools.GetAPSProject(masterCloudFolder.HubId, masterCloudFolder.ProjectId);
                // The upload is treated as BIM 360 only when the project type contains "bim360",
                // ignoring case. An unknown project counts as not BIM 360.
                bool forBim360 = apsProject?.Type.ToLower().Contains("bim360") ?? false;

                bool ok = APSTools.UploadItem(masterCloudFolder.ProjectId, masterCloudFolder.Id, localXmlPath, forBim360);
                if (ok)
                {
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(UploadGarberenXmlToCloud)}: garberen.xml uploaded to ACC successfully.");
                }
                else
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(UploadGarberenXmlToCloud)}: Failed to upload garberen.xml to ACC.");
                    // A false result is turned into an exception so that the caller's catch logs
                    // it. The catch below also logs it and rethrows.
                    throw new Exception("Failed to upload garberen.xml to ACC");
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(UploadGarberenXmlToCloud)}: Error uploading garberen.xml - {ex.Message}");
                throw;
            }
        }

        // ── Step 1: Pick master target ───────────────────────────────────────────

        /// <summary>
        /// Scans a master .rvt at <paramref name="masterPath"/> and extracts each existing
        /// scope-box column, returning metadata for the RDO picker dialog.
        /// Used to offer "append to existing column" targets.
        /// </summary>
        private List<RdoAppendColumnInfo>? ScanMasterColumnsFromPath(string masterPath)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumnsFromPath)}");
            // openedTemp records whether this method opened the document, so only a copy it opened
            // itself is closed in the finally block.
            Document? tempDoc = null;
            bool openedTemp = false;
            try
            {
                // Reuse the already-open master session when present.
                foreach (Document open in _uiapp.Application.Documents)
                {
                    // A master that is already open is reused by matching the local path
                    // case-insensitively, and it is left open afterwards.
                    if (open == null || open.IsFamilyDocument) continue;
                    if (string.Equals(open.PathName, masterPath, StringComparison.OrdinalIgnoreCase))
                    {
                        tempDoc = open;
                        break;
                    }
                }

                if (tempDoc == null)
                {
                    var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(masterPath);
                    // Otherwise the master is opened detached with worksets kept, only to read
                    // scope boxes. It is closed without saving below.
                    var openOpts = new OpenOptions
                    {
                        DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets
                    };
                    tempDoc = _uiapp.Application.OpenDocumentFile(modelPath, openOpts);
                    openedTemp = true;
                }

                if (tempDoc == null) return null;

                var cols = ScanMasterColumns(tempDoc);
                // Null, not an empty list, is returned when there are no columns. Callers treat
                // null as "no append targets".
                return cols.Count > 0 ? cols : null;
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumnsFromPath)}: failed - {ex.Message}");
                return null;
            }
            finally
            {
                if (openedTemp && tempDoc != null)
                {
                    try { tempDoc.Close(false); } catch (Exception closeEx)
                    {
                        Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumnsFromPath)}: could not close temp document - {closeEx.Message}");
                    }
                }
            }
        }

        /// <summary>
        /// Extracts each existing scope-box from the given document, groups them into columns by XCentre,
        /// and builds an RdoAppendColumnInfo for each column.
        /// </summary>
        private List<RdoAppendColumnInfo> ScanMasterColumns(Document destDoc)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumns)}");
            var columns = new List<RdoAppendColumnInfo>();

            var allScopeBoxes = new FilteredElementCollector(destDoc)
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .WhereElementIsNotElementType()
                .ToList();

            // An empty list, not null, is returned for a master without scope boxes.
            if (allScopeBoxes.Count == 0)
            {
                return columns;
            }

            // Read the scope box's original Rule code from its garberen Conditions schema.
            // The element NAME is the EXPANDED option name, but the suffix groups
            // in the doc are keyed by the CODE.
            var conditionsSchema = SchemaProvider.ScopeBoxOptionSchema();
            var xCentres = new List<(Element Elem, double X, double Y, string RuleCode)>();
            foreach (var sb in allScopeBoxes)
            {
                var bbox = sb.get_BoundingBox(null);
                if (bbox == null) continue;

                double xCentre = (bbox.Min.X + bbox.Max.X) / 2.0;
                double yCentre = (bbox.Min.Y + bbox.Max.Y) / 2.0;

                // The element name is the fallback whenever no Rule code can be read.
                string ruleCode = sb.Name;
                try
                {
                    var dao = ElementDaoFactory.Create(sb);
                    var ent = dao.GetEntity(conditionsSchema);
                    if (ent.IsValid())
                    {
                        var conditions = ent.Get<IList<Entity>>("Conditions");
                        // Only the first Conditions entry is consulted for the Rule code.
                        if (conditions != null && conditions.Count > 0 && conditions[0] is Entity c && c.IsValid())
                        {
                            var rule = c.Get<string>("Rule");
                            if (!string.IsNullOrEmpty(rule))
                                ruleCode = rule;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumns)}: Could not read Rule code from scope box '{sb.Name}' - using element name as fallback - {ex.Message}");
                }

                xCentres.Add((sb, xCentre, yCentre, ruleCode));
            }

            // Group by X centre (within 1 ft tolerance)
            var groups = new List<List<(Element E, double X, double Y, string RuleCode)>>();
            foreach (var sb in xCentres)
            {
                bool foundGroup = false;
                foreach (var group in groups)
                {
                    // Each box is compared only with the first member of a group, not with the
                    // group average. For X centres 100.0, 100.8 and 101.5, the second joins the
                    // first (0.8 ft apart) but the third starts a new column (1.5 ft from 100.0).
                    if (Math.Abs(group[0].X - sb.X) < 1.0)
                    {
                        group.Add(sb);
                        foundGroup = true;
                        break;
                    }
                }
                if (!foundGroup)
                    groups.Add([sb]);
            }

            // Sort groups left to right by XCentre
            groups.Sort((a, b) => a[0].X.CompareTo(b[0].X));

            int colIndex = 0;
            foreach (var group in groups)
            {
                colIndex++;

                // Compute XCentre as average X centre of the group
                var colXCentre = group.Average(g => g.X);

                // Compute RowCount as count of scope boxes in the group
                int rowCount = group.Count;

                // Extract the Rule codes (not the expanded element names) —
                // the doc's suffix groups are keyed by the code.
                var ruleCodeList = group.Select(g => g.RuleCode).ToList();

                // Compute OptionGapFt from the Y spacing and the top box's height
                double gapFt;
                // A column with a single box has no spacing to measure, so the default gap
                // applies.
                if (group.Count >= 2)
                {
                    // Rows are read top-down by Y centre, so the top box is the reference for both
                    // the spacing and the height.
                    var sortedByY = group.OrderByDescending(g => g.Y).ToList();
                    var firstSbBbox = sortedByY[0].E.get_BoundingBox(null);
                    double firstBoxHeightFt = firstSbBbox != null ? Math.Abs(firstSbBbox.Max.Y - firstSbBbox.Min.Y) : 0;
                    double yCentreDelta = Math.Abs(sortedByY[0].Y - sortedByY[1].Y);
                    // The gap is the centre-to-centre distance of the two highest boxes minus the
                    // height of the top box, floored at zero. With centres at Y 0 and -60 and a 50
                    // ft tall top box, the gap is 60 - 50 = 10 ft. Only the top two boxes are
                    // measured.
                    gapFt = Math.Max(0, yCentreDelta - firstBoxHeightFt);
                }
                else
                {
                    // Default: 10 ft gap between options
                    gapFt = 10.0;
                }

                // Create display label: common prefix of the rule codes, or a numbered fallback
                string displayLabel = ruleCodeList.Count > 0 ? ExtractCommonPrefix(ruleCodeList) : "";
                // A column with no shared code prefix is labelled by its position, counting from 1
                // left to right.
                if (string.IsNullOrEmpty(displayLabel))
                    displayLabel = $"Column {colIndex}";

                // For example "A_B (3 options)" or "Column 2 (1 option)".
                displayLabel = $"{displayLabel} ({rowCount} option{(rowCount != 1 ? "s" : "")})";

                columns.Add(new RdoAppendColumnInfo
                {
                    XCentre = colXCentre,
                    RowCount = rowCount,
                    OptionGapFt = gapFt,
                    RuleCodes = ruleCodeList,
                    DisplayLabel = displayLabel
                });
            }

            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumns)}: {columns.Count} column(s) found: {string.Join(", ", columns.Select(c => c.DisplayLabel))}");
            return columns;
        }

        /// <summary>
        /// Extracts the common prefix from a list of code strings by splitting on '_' and
        /// keeping the leading segments that ALL items share (case-insensitive).
        /// </summary>
        private static string ExtractCommonPrefix(List<string> codes)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ExtractCommonPrefix)}");
            // Null or empty input yields an empty prefix, and the caller then uses the numbered
            // label.
            if (codes == null || codes.Count == 0) return string.Empty;
            // A single code is returned whole as its own prefix.
            if (codes.Count == 1) return codes[0];

            var splitCodes = codes.Select(c => c.Split('_')).ToList();
            // Only as many segments as the shortest code has can be shared.
            int minSegments = splitCodes.Min(s => s.Length);

            var commonSegments = new List<string>();
            for (int i = 0; i < minSegments; i++)
            {
                string value = splitCodes[0][i];
                // Stops at the first segment that differs. "A_B_1" and "a_B_2" give "A_B", spelt
                // as in the first code.
                if (splitCodes.All(s => string.Equals(s[i], value, StringComparison.OrdinalIgnoreCase)))
                    commonSegments.Add(value);
                else
                    break;
            }

            // Returns an empty string when even the first segments differ.
            return string.Join("_", commonSegments);
        }

        /// <summary>Step 4 — Create the master from the first source if it doesn't exist yet, then open it detached.</summary>
        private Result Step4_OpenMaster(
            string masterPath,
            List<RdoSourceWorkItem> sourceWorkItems,
            ref Document destDoc,
            ref bool isNewMaster)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}");
            // ---- Open or create master Revit document ----
            isNewMaster = !File.Exists(masterPath);

            // A master counts as new only when no file exists at the path. Existing files are
            // reused and never re-seeded.
            if (isNewMaster)
            {
                // Seed the master from source 0, then open it.
                var seedPath = sourceWorkItems[0].SrcPath;
                var seedDoc = sourceWorkItems[0].SrcDoc;

                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Creating new master at {masterPath} (seed: {Path.GetFileName(seedPath)})");

                // The Solve View is ensured in the seed before copying, so the master inherits it.
                // Without it the run is cancelled and the sources this flow opened are closed.
                if (!SolveViewHelper.EnsureDefaultSolveViewExists(seedDoc))
                {
                    MessageBox.Show(
                        "Could not create a default Solve View in the source file." + Environment.NewLine +
                        "Please open the source file, go to GarbeRen Settings, set up a Solve View, then re-run the RDO Converter.",
                        "GarbeRen — RDO Converter",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning);
                    foreach (var w in sourceWorkItems)
                    {
                        if (w.NeedsClose)
                        {
                            try { w.SrcDoc.Close(false); } catch (Exception unimportant)
                            {
                                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Could not close source document during cleanup — {unimportant.Message}");
                            }
                        }
                    }
                    return Result.Cancelled;
                }

                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Seed doc has Solve View — master will inherit it via File.Copy");
                try
                {
                    // Cloud seeds have no local file that File.Copy can read —
                    // save to a temporary local file first, then copy.
                    if (string.IsNullOrEmpty(seedPath) || !File.Exists(seedPath))
                    {
                        Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Seed is a cloud model — saving to temporary local file first");
                        // A random temporary file name, so repeated runs never collide.
                        var tempPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".rvt");
                        // Workshared cloud seeds are copied from the local cache after a save.
                        // Non-workshared ones are saved directly to the temporary file.
                        if (seedDoc.IsWorkshared)
                        {
                            // Save the seed first so the local cache is up to date,
                            // then copy the cached file.
                            seedDoc.Save();
                            var cacheFile = ProjectTools.GetLocalCacheFile(_uiapp.Application);
                            // When no cache file is found, seedPath keeps its original value, and
                            // the copy below throws into the catch that reports the failure.
                            if (!string.IsNullOrEmpty(cacheFile))
                            {
                                File.Copy(cacheFile, tempPath, overwrite: true);
                                seedPath = tempPath;
                            }
                        }
                        else
                        {
                            seedDoc.SaveAs(tempPath);
                            seedPath = tempPath;
                        }
                        Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Cloud seed saved to temporary location: {tempPath}");
                    }

                    // The master folder is created if needed. The copy does not overwrite, so an
                    // existing file at the path makes it throw.
                    var masterDir = Path.GetDirectoryName(masterPath);
                    if (!string.IsNullOrEmpty(masterDir))
                        Directory.CreateDirectory(masterDir);

                    // Copy the seed file to create the master.
                    File.Copy(seedPath, masterPath, overwrite: false);
                }
                catch (Exception ex)
                {
                    MessageBox.Show(
                        "Could not create the master file:" +
                        Environment.NewLine + ex.Message,
                        "GarbeRen — RDO Converter",
                        MessageBoxButton.OK,
                        MessageBoxImage.Error);
                    return Result.Failed;
                }
            }

            // ── Close any pre-existing copy of master before reopening ──
            // OpenAndActivateDocument returns the already-open doc if present.
            // Close it first so we always open a fresh copy.
            foreach (Document open in _uiapp.Application.Documents)
            {
                if (open == null || open.IsFamilyDocument) continue;
                // Only the first open document with a matching local path is closed. Unsaved
                // changes in it are discarded.
                if (string.Equals(open.PathName, masterPath, StringComparison.OrdinalIgnoreCase))
                {
                    Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Closing stale master document before reopening");
                    try { open.Close(false); } catch (Exception ex)
                    {
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Could not close stale master — {ex.Message}");
                    }
                    break;
                }
            }

            try
            {
            var mp = ModelPathUtils.ConvertUserVisiblePathToModelPath(masterPath);
            // The master is opened detached with worksets kept, so the conversion edits a detached
            // copy and not a central model.
            var masterOpenOpts = new OpenOptions
            {
                DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets,
            };
                destDoc = _uiapp.OpenAndActivateDocument(mp, masterOpenOpts, false).Document;
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Master document opened: {destDoc.PathName}");
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                MessageBox.Show(
                    "Could not open the master document:" + Environment.NewLine + ex.Message,
                    "GarbeRen — RDO Converter",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);
                return Result.Failed;
            }
        }

        /// <summary>
        /// Step 5 — Compute the starting X origin for conversion output.
        /// When populating an existing master (not new), start after existing scope boxes.
        /// Returns double.NaN when no offset needed (new master, empty existing master or append mode).
        /// </summary>
        private double Step5_ComputeOriginX(Document destDoc, bool isNewMaster, double fileGapFt)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5_ComputeOriginX)}");
            // NaN tells later steps to use the default origin rather than an offset.
            if (isNewMaster) return double.NaN;

            var allScopeBoxes = new FilteredElementCollector(destDoc)
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .WhereElementIsNotElementType()
                .ToList();

            // An existing master with no scope boxes behaves like a new one.
            if (allScopeBoxes.Count == 0) return double.NaN;

            // Append mode (fileGap=0): keep the default RdoOriginX so new conversions
            // land alongside the existing scope boxes — not out in empty space.
            if (fileGapFt == 0.0)
            {
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5_ComputeOriginX)}: Append mode (fileGap=0) — reusing default RdoOriginX; {allScopeBoxes.Count} existing scope box(es)");
                return double.NaN;
            }

            // The rightmost scope box edge is the reference. Boxes without a bounding box are
            // ignored.
            double maxBBoxX = double.MinValue;
            foreach (var sb in allScopeBoxes)
            {
                var bbox = sb.get_BoundingBox(null);
                if (bbox != null && bbox.Max.X > maxBBoxX)
                    maxBBoxX = bbox.Max.X;
            }

            if (maxBBoxX > double.MinValue)
            {
                double gap = fileGapFt > 0 ? fileGapFt : 300.0; // fallback if caller passed a negative value or NaN
                // With the rightmost edge at 850 ft and a 300 ft gap, the first new origin is 1150
                // ft.
                double origin = maxBBoxX + gap;
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5_ComputeOriginX)}: Existing master max X = {maxBBoxX:F1} ft → first new origin X = {origin:F1} ft (gap={gap:F1})");
                return origin;
            }
            return double.NaN;
        }

        /// <summary>Returns the largest number of scope boxes found in any one column of the master.</summary>
        private int CountExistingScopeBoxes(Document destDoc)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(CountExistingScopeBoxes)}");
            var allScopeBoxes = new FilteredElementCollector(destDoc)
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .WhereElementIsNotElementType()
                .ToList();
            // Zero is returned for an empty master.
            if (allScopeBoxes.Count == 0) return 0;

            // Group scope boxes by their X centre. 1 ft tolerance defines a column
            var xCentreGroups = new List<List<double>>();
            foreach (var sb in allScopeBoxes)
            {
                var bbox = sb.get_BoundingBox(null);
                if (bbox == null) continue;
                double xCentre = (bbox.Min.X + bbox.Max.X) / 2.0;

                bool foundGroup = false;
                foreach (var group in xCentreGroups)
                {
                    // As in ScanMasterColumns, each box is compared only with the first X centre
                    // of a group, within 1 ft.
                    if (Math.Abs(group[0] - xCentre) < 1.0) // 1 ft tolerance
                    {
                        group.Add(xCentre);
                        foundGroup = true;
                        break;
                    }
                }
                if (!foundGroup)
                    xCentreGroups.Add([xCentre]);
            }

            int maxInColumn = 0;
            foreach (var group in xCentreGroups)
            {
                if (group.Count > maxInColumn)
                    maxInColumn = group.Count;
            }
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(CountExistingScopeBoxes)}: {allScopeBoxes.Count} total scope boxes across {xCentreGroups.Count} column(s), max per column = {maxInColumn}");
            // Returns the size of the tallest column, not the total number of boxes.
            return maxInColumn;
        }

        /// <summary>
        /// Step 5b — Consolidate base views into a usable state.
        /// Runs once before the conversion loop, in its own transaction:
        ///   1. (New master only) Rename seed views to drop the F0x_ prefix.
        ///   2. Clear VIEWER_OPTION_VISIBILITY on every elevation/section view
        ///      to prevent cascade-delete when DO views are removed.
        ///   3. Delete any plan views with a non-invalid VIEWER_OPTION_VISIBILITY param
        ///      (DO-specific views that would be cascaded on DO deletion).
        /// </summary>
        private Dictionary<string, ElementId> Step5b_ConsolidateSeedViews(Document destDoc, bool isNewMaster)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5b_ConsolidateSeedViews)}");
            var renamedViewMap = new Dictionary<string, ElementId>(StringComparer.OrdinalIgnoreCase);

            // All three consolidation steps share one transaction. Any exception that escapes
            // rolls back renames, clears and deletions together.
            using var viewTx = new Transaction(destDoc, "RDO: Consolidate F0x_ views in master");
            var viewFail = viewTx.GetFailureHandlingOptions();
            viewFail.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            viewTx.SetFailureHandlingOptions(viewFail);
            viewTx.Start();

            try
            {
                int renamedCount = 0;
                int deletedCount = 0;
                int dependentsDeleted = 0;

                // ── 1. Rename seed views for new masters ──
                if (isNewMaster)
                    ConsolidateFacadeSeedViews(destDoc, renamedViewMap, ref renamedCount, ref deletedCount, ref dependentsDeleted);

                // ── 2. Clear VIEWER_OPTION_VISIBILITY on elevation/section views ──
                int elevCleared = ClearElevationOptionVisibility(destDoc);

                // ── 3. Delete any plan views with a non-invalid VIEWER_OPTION_VISIBILITY param ──
                // These are DO-specific views that would be cascaded on DO deletion.
                int doViewsDeleted = DeleteDesignOptionViews(destDoc);

                viewTx.Commit();
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5b_ConsolidateSeedViews)}: complete — {renamedCount} views renamed, {deletedCount} seed views deleted, {doViewsDeleted} DO views deleted, {dependentsDeleted} dependent views deleted, {elevCleared} elev/section views cleared (isNewMaster={isNewMaster})");
            }
            catch (Exception ex)
            {
                // On rollback the rename map may already hold entries for views whose renames were
                // undone. It is returned in that state.
                viewTx.RollBack();
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5b_ConsolidateSeedViews)}: view consolidation failed — {ex.Message}");
            }

            return renamedViewMap;
        }

        /// <summary>
        /// For new master files: renames F01_ seed views to bare names (e.g. "F01_A08.06" → "A08.06")
        /// and deletes all other F0x_ seed views, plus any existing bare view that would clash with a rename.
        /// Must be called inside an active transaction.
        /// Clears any VIEWER_OPTION_VISIBILITY pointers on the renamed views.
        /// </summary>
        private static void ConsolidateFacadeSeedViews(
            Document destDoc,
            Dictionary<string, ElementId> renamedViewMap,
            ref int renamedCount,
            ref int deletedCount,
            ref int dependentsDeleted)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}");
            // ── Rename ALL F0x_ prefixed views to bare names ──
            var prefixPattern = new Regex(@"^[A-Z](\d+)[_\-](.+)$", RegexOptions.IgnoreCase);
            // All non-template views are included, not only plans, so elevations and sections with
            // a prefix are renamed or deleted too.
            var allViews = new FilteredElementCollector(destDoc)
                .OfClass(typeof(View))
                .Cast<View>()
                .Where(v => v != null && v.IsValidObject && !v.IsTemplate && !string.IsNullOrEmpty(v.Name))
                .ToList();

            // Build a lookup of existing bare names so we can detect clashes
            var existingBareNames = new Dictionary<string, ElementId>(StringComparer.OrdinalIgnoreCase);
            foreach (var v in allViews)
            {
                var m = prefixPattern.Match(v.Name);
                if (!m.Success)
                {
                    // Views with no prefix are the candidates for a name clash with a renamed seed
                    // view.
                    if (!existingBareNames.ContainsKey(v.Name))
                        existingBareNames[v.Name] = v.Id;
                }
            }

            // Separate renames from deletions: F01_ views are renamed to their bare name,
            // all other prefixed views are deleted.
            var pendingRenames = new List<(ElementId Id, string NewName)>();
            var viewsToDelete = new List<ElementId>();
            foreach (var v in allViews)
            {
                var m = prefixPattern.Match(v.Name);
                if (!m.Success) continue;
                // Group 1 is the digits after the leading letter, parsed as an integer, so "F01",
                // "F1" and "A01" all count as group 1 and are renamed. Every other number is
                // deleted.
                int groupNum = int.Parse(m.Groups[1].Value);
                string bareName = m.Groups[2].Value;
                if (groupNum == 1)
                {
                    // Check for a clash with an existing header view
                    if (existingBareNames.TryGetValue(bareName, out var clashId))
                    {
                        // A bare view that already holds the target name is deleted before the
                        // rename, because the rename would otherwise collide with it. Only the
                        // first bare view of a given name was recorded in existingBareNames.
                        viewsToDelete.Add(clashId);
                        Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Queuing delete of conflicting bare view id={clashId.Value} to allow rename of '{v.Name}' → '{bareName}'");
                    }
                    pendingRenames.Add((v.Id, bareName));
                }
                else
                {
                    viewsToDelete.Add(v.Id);
                }
            }

            // Delete all non-first views + any conflicting bare views
            foreach (var vid in viewsToDelete)
            {
                // Deletes run before renames so a clashing bare name is freed first. Each delete
                // has its own try, so one failure does not stop the rest.
                try
                {
                    var item = destDoc.GetElement(vid);
                    if (item == null) continue;
                    string name = item.Name;
                    destDoc.Delete(vid);
                    deletedCount++;
                    Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Deleted seed view '{name}'");
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Could not delete seed view {vid.Value} — {ex.Message}");
                }
            }

            // Rename the first (F01_) views to bare names.
            // Dependent views are deleted BEFORE renaming the base view so that
            // the rename does not cascade into naming conflicts.
            foreach (var (vid, newName) in pendingRenames)
            {
                try
                {
                    var view = destDoc.GetElement(vid) as View;
                    if (view == null || !view.IsValidObject)
                        continue;

                    string oldName = view.Name;

                    // ── Delete dependent views BEFORE renaming ──
                    try
                    {
                        // A dependent view that cannot be deleted is logged, and the parent is
                        // still renamed.
                        var dependentIds = view.GetDependentViewIds();
                        foreach (var depId in dependentIds)
                        {
                            try
                            {
                                destDoc.Delete(depId);
                                dependentsDeleted++;
                                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Deleted dependent view id={depId.Value} of '{oldName}'");
                            }
                            catch (Exception depEx)
                            {
                                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Could not delete dependent view id={depId.Value} of '{oldName}' — {depEx.Message}");
                            }
                        }
                    }
                    catch (Exception depEx)
                    {
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Could not enumerate dependents of '{oldName}' — {depEx.Message}");
                    }

                    // Now rename the parent — no dependents remain to cascade-rename.
                    view.Name = newName;
                    renamedCount++;
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Renamed view '{oldName}' → '{newName}'");
                    // Track the mapping for reference resolution (view name without DO prefix)
                    string normalizedName = RdoNamingService.NormaliseViewName(newName);
                    // The first view to claim a normalised name keeps it. Later views that
                    // normalise to the same name are renamed but not added to the map.
                    if (!renamedViewMap.ContainsKey(normalizedName))
                    {
                        renamedViewMap[normalizedName] = view.Id;
                        Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: renamedViewMap['{normalizedName}'] = id={view.Id.Value}");
                    }
                    // Clear any VIEWER_OPTION_VISIBILITY pointer on this renamed view so it
                    // is not removed when the source option set is torn down.
                    try
                    {
                        var optVisParam = view.get_Parameter(BuiltInParameter.VIEWER_OPTION_VISIBILITY);
                        if (optVisParam != null && !optVisParam.IsReadOnly)
                        {
                            optVisParam.Set(ElementId.InvalidElementId);
                            Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Cleared VIEWER_OPTION_VISIBILITY on renamed view '{newName}'");
                        }
                    }
                    catch (Exception optEx)
                    {
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Could not clear VIEWER_OPTION_VISIBILITY on '{newName}' — {optEx.Message}");
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Could not rename view id={vid.Value} → '{newName}' — {ex.Message}");
                }
            }

            Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: {renamedCount} renamed, {dependentsDeleted} dependent views deleted, {deletedCount} seed views deleted");
        }

        /// <summary>Clears VIEWER_OPTION_VISIBILITY on every elevation/section view to prevent cascade-delete.</summary>
        private static int ClearElevationOptionVisibility(Document destDoc)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ClearElevationOptionVisibility)}");
            int cleared = 0;
            // The collector is materialised first, so parameter changes made inside the loop do
            // not disturb the enumeration.
            foreach (View v in new FilteredElementCollector(destDoc).OfClass(typeof(View)).Cast<View>().ToList())
            {
                if (v is null || !v.IsValidObject || v.IsTemplate)
                    continue;
                // Only elevation and section views.
                if (v.ViewType != ViewType.Elevation && v.ViewType != ViewType.Section)
                    continue;
                try
                {
                    var ovParam = v.get_Parameter(BuiltInParameter.VIEWER_OPTION_VISIBILITY);
                    if (ovParam != null && !ovParam.IsReadOnly)
                    {
                        var curId = ovParam.AsElementId();
                        // Only views that actually point at an option are changed and counted.
                        if (curId != null && curId != ElementId.InvalidElementId)
                        {
                            ovParam.Set(ElementId.InvalidElementId);
                            cleared++;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ClearElevationOptionVisibility)}: Could not clear VIEWER_OPTION_VISIBILITY on elev view '{v.Name}' — {ex.Message}");
                }
            }
            if (cleared > 0)
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ClearElevationOptionVisibility)}: Cleared VIEWER_OPTION_VISIBILITY on {cleared} elevation/section views (prevents cascade-delete)");
            return cleared;
        }
        /// <summary>
        /// Deletes plan views still tied to a design option, except names that keep a prefix. On a
        /// new master, the views renamed earlier have already had this link cleared, so they
        /// survive.
        /// </summary>
        private static int DeleteDesignOptionViews(Document destDoc)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteDesignOptionViews)}");
                // ── Delete plan views with non-invalid VIEWER_OPTION_VISIBILITY param ──
                var doPattern = new Regex(@"^[A-Z]\d+[_\-]", RegexOptions.IgnoreCase);
                int doViewsDeleted = 0;
                // The collector is materialised first because views are deleted inside the loop.
                foreach (View v in new FilteredElementCollector(destDoc).OfClass(typeof(View)).Cast<View>().ToList())
                {
                    if (v is null || !v.IsValidObject || v.IsTemplate)
                        continue;
                    if (!(v is ViewPlan))
                        continue;
                    // Skip views that still have an F0x_ prefix.
                    if (doPattern.IsMatch(v.Name))
                        continue;
                    try
                    {
                        var ovParam = v.get_Parameter(BuiltInParameter.VIEWER_OPTION_VISIBILITY);
                        if (ovParam is null)
                            continue;
                        var curId = ovParam.AsElementId();
                        // Views whose parameter is missing or invalid are kept.
                        if (curId != null && curId != ElementId.InvalidElementId)
                        {
                            string name = v.Name;
                            destDoc.Delete(v.Id);
                            doViewsDeleted++;
                            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteDesignOptionViews)}: Deleted DO-specific view '{name}' (VIEWER_OPTION_VISIBILITY={curId.Value})");
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteDesignOptionViews)}: Could not delete DO-specific view '{v.Name}' — {ex.Message}");
                    }
                }

                return doViewsDeleted;
        }

        // ── Orchestrator ────────────────────────────────────────────────────────

        internal RdoConverterOrchestrator(UIApplication uiapp)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(RdoConverterOrchestrator)}");
            _uiapp = uiapp;
        }

        /// <summary>Orchestrate the entire RDO converter workflow: pick master, sources, open docs, select options, convert.</summary>
        internal Result Run(Document doc)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Run)}");
            try
            {
                // ---- Step 1: Pick target master ----
                string activeDocPath = string.Empty;
                string masterPath = string.Empty;
                bool masterSaveToCloud = false;
                APSFolder? masterCloudFolder = null;

                // Each step's result is returned as is when it is not Succeeded, so a cancellation
                // in a picker ends the run quietly.
                var step1 = Step1_PickMaster(doc, ref activeDocPath, ref masterPath, ref masterSaveToCloud, ref masterCloudFolder);
                if (step1 != Result.Succeeded)
                    return step1;

                // ---- Scan master for existing scope-box columns (append mode) ----
                List<RdoAppendColumnInfo>? masterColumns = null;
                // Existing columns are offered as append targets only when the master file already
                // exists on disk.
                if (File.Exists(masterPath))
                {
                    masterColumns = ScanMasterColumnsFromPath(masterPath);
                }

                // ---- Step 2: Pick source design-option files ----
                var sourcePaths = new List<string>();
                var cloudSources = new List<RdoCloudSourceItem>();
                var sourcesInOrder = new List<(string FilePath, RdoCloudSourceItem? Cloud)>();

                var step2 = Step2_PickSources(activeDocPath, masterPath, ref sourcePaths, ref cloudSources, ref sourcesInOrder);
                if (step2 != Result.Succeeded)
                    return step2;

                var sourceWorkItems = new List<RdoSourceWorkItem>();

                var step3 = Step3_CollectWorkItems(sourcesInOrder, ref sourceWorkItems, masterColumns);
                if (step3 != Result.Succeeded)
                    return step3;

                Document destDoc = null!;
                bool isNewMaster = false;
                // Its result is checked only after garberen.xml has been ensured, so the XML file
                // exists next to the master even when opening fails.
                var step4 = Step4_OpenMaster(masterPath, sourceWorkItems, ref destDoc, ref isNewMaster);

                var masterLspec = Path.Combine(Path.GetDirectoryName(masterPath)!, "garberen.xml");
                GarbeRenXml.CreateNewFileIfDontExist(masterLspec);

                if (step4 != Result.Succeeded)
                    return step4;

                // ---- Step 5: Determine master origin X offset ----
                // If the selected master already contains scope boxes, start the new conversion
                // to the right of them (after the rightmost extent + the file gap).
                // Otherwise use the global default (RdoOriginX) — new masters have no prior geometry.
                double firstFileFileGap = sourceWorkItems.Count > 0 ? sourceWorkItems[0].FileGapFt : double.NaN;
                // The first work item's file gap decides how an existing master is offset. A zero
                // gap returns NaN, so the default origin is kept.
                double masterOriginX = Step5_ComputeOriginX(destDoc, isNewMaster, firstFileFileGap);

                // ---- Step 5b: Consolidate base views ----
                var renamedViewMap = Step5b_ConsolidateSeedViews(destDoc, isNewMaster);

                // ---- Conversion loop ----
                Element? lastScopeBox = null;
                var convertResults = new List<RdoConvertResult>();
                // The same garberen.xml path as masterLspec above.
                var lspecFile = Path.Combine(Path.GetDirectoryName(masterPath)!, "garberen.xml");
                Step6_ConversionLoop(destDoc, sourceWorkItems, masterOriginX, ref lastScopeBox, convertResults, renamedViewMap, lspecFile);

                // ---- Step 6b: Expand view crop boxes so all converted geometry is visible ----
                Step6b_ExpandCropBoxes(destDoc);

                // ---- Save master to disk ----
                Step7_SaveMaster(destDoc, masterPath);

                // ---- Step 7c: Register master as a RevitProjectFiles entry in garberen.xml ----
                // Runs before the cloud publish, which closes the master.
                Step7c_RegisterMasterProjectFile(destDoc);

                // ---- Upload master to ACC cloud folder if user requested cloud save ----
                if (masterSaveToCloud && masterCloudFolder != null)
                {
                    // Runs after the local save because the publish uploads the saved file.
                    Step7b_PublishToCloud(destDoc, masterPath, masterCloudFolder);

                    // The XML is uploaded again here through SettingTools, in addition to the
                    // upload attempted inside the publish step. Failure is only logged.
                    if (!SettingTools.UploadXMLFiles(lspecFile, true, false, false, false, masterCloudFolder.HubId, masterCloudFolder.ProjectId, masterCloudFolder.Id))
                    {
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Run)}: Failed to upload garberen.xml to cloud.");
                    }
                }

                // ---- Aggregate conversion results into a single summary dialog ----
                if (convertResults.Count > 0)
                {
                    // The summary dialog is modal and appears only when at least one result was
                    // recorded.
                    var resultDialogLocal = new RdoResultDialog(convertResults);
                    resultDialogLocal.ShowDialog();
                }

                // Failure is returned only when no conversion produced a scope box and no result
                // reports success.
                if (lastScopeBox == null && !convertResults.Any(r => r.IsSuccess))
                    return Result.Failed;

                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Run)}: Unhandled exception — {ex.Message}");
                Logger.LogError($"{nameof(RdoConverterOrchestrator)}.{nameof(Run)}", ex);
                MessageBox.Show(
                    "An unexpected error occurred during the RDO conversion:" + Environment.NewLine + ex.Message,
                    "GarbeRen — RDO Converter",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);
                return Result.Failed;
            }
        }

        /// <summary>Step 1 — Determine active doc, show master picker, persist selection.</summary>
        private Result Step1_PickMaster(
            Document doc,
            ref string activeDocPath,
            ref string masterPath,
            ref bool masterSaveToCloud,
            ref APSFolder? masterCloudFolder)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step1_PickMaster)}");
            string projectFolder;
            string baseName;
            // Cloud models have no local folder, so the default master goes to My Documents and
            // activeDocPath stays empty.
            if (doc.IsModelInCloud)
            {
                baseName = Path.GetFileNameWithoutExtension(doc.Title);
                projectFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
            }
            else
            {
                // An unsaved local document cannot seed a default path, so the run is cancelled.
                if (string.IsNullOrEmpty(doc.PathName))
                {
                    MessageBox.Show(
                        "The active document has not been saved to disk yet." + Environment.NewLine +
                        "Please save the document first, then re-run the converter.",
                        "GarbeRen — RDO Converter",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning);
                    return Result.Cancelled;
                }
                activeDocPath = doc.PathName;
                projectFolder = Path.GetDirectoryName(activeDocPath)!;
                baseName = Path.GetFileNameWithoutExtension(activeDocPath);
            }

            var settings = RdoSettings.Load();
            // The last master path used takes priority over "<name>_Master.rvt" next to the active
            // document.
            var defaultMasterPath = settings.LastMasterPath is { Length: > 0 } last ? last : Path.Combine(projectFolder, $"{baseName}_Master.rvt");

            var masterDialog = new RdoMasterPickerDialog(defaultMasterPath);
            var masterHelper = new WindowInteropHelper(masterDialog);
            masterHelper.Owner = _uiapp.MainWindowHandle;
            if (masterDialog.ShowDialog() != true)
                return Result.Cancelled;

            masterPath = masterDialog.MasterPath;
            masterSaveToCloud = masterDialog.SaveToCloud;
            masterCloudFolder = masterDialog.CloudFolder;

            // The choice is stored before any conversion runs, so a cancelled or failed run still
            // remembers it.
            settings.LastMasterPath = masterPath;
            settings.Save();

            return Result.Succeeded;
        }

        /// <summary>Step 2 — Show source-file picker, collect active doc + siblings as sources.</summary>
        private Result Step2_PickSources(
            string activeDocPath,
            string masterPath,
            ref List<string> sourcePaths,
            ref List<RdoCloudSourceItem> cloudSources,
            ref List<(string FilePath, RdoCloudSourceItem? Cloud)> sourcesInOrder)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step2_PickSources)}");
            var siblingFiles = new List<string>();
            foreach (Document open in _uiapp.Application.Documents)
            {
                // Family documents are never offered as sources.
                if (open == null || open.IsFamilyDocument) continue;
                // In-place open of a cloud model can have an empty PathName.
                var candidatePath = open.IsWorkshared
                    ? ModelPathUtils.ConvertModelPathToUserVisiblePath(open.GetWorksharingCentralModelPath())
                    : open.PathName;
                // Workshared documents are listed by their central path. Documents without a path
                // are skipped.
                if (string.IsNullOrEmpty(candidatePath)) continue;
                // The active document is already offered separately, so it is excluded from the
                // sibling list.
                if (string.Equals(candidatePath, activeDocPath, StringComparison.OrdinalIgnoreCase)) continue;
                if (!candidatePath.EndsWith(".rvt", StringComparison.OrdinalIgnoreCase)) continue;
                siblingFiles.Add(candidatePath);
            }

            var picker = new RdoSourcePickerDialog(activeDocPath, siblingFiles);
            var pickerHelper = new WindowInteropHelper(picker);
            pickerHelper.Owner = _uiapp.MainWindowHandle;
            if (picker.ShowDialog() != true)
                return Result.Cancelled;

            sourcePaths = picker.SelectedSourcePaths;
            cloudSources = picker.SelectedCloudSources;
            sourcesInOrder = picker.SelectedSourcesInOrder;
            // Selecting nothing cancels the run.
            if (sourcePaths.Count == 0 && cloudSources.Count == 0)
                return Result.Cancelled;

            // Block the master target being the same file as a source.
            foreach (var srcPath in sourcePaths)
            {
                // Only local source paths are compared with the master path. Cloud sources are not
                // checked.
                if (!string.Equals(masterPath, srcPath, StringComparison.OrdinalIgnoreCase)) continue;
                MessageBox.Show(
                    "The master file cannot be the same as a source file:" + Environment.NewLine +
                    masterPath + Environment.NewLine +
                    "Please re-run and choose a different master path (e.g. append _Master to the name).",
                    "GarbeRen — RDO Converter",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }

        /// <summary>Step 3 — Open/collect source docs, detect design options, pick options, collect converter settings.</summary>
        private Result Step3_CollectWorkItems(
            List<(string FilePath, RdoCloudSourceItem? Cloud)> sourcesInOrder,
            ref List<RdoSourceWorkItem> sourceWorkItems,
            List<RdoAppendColumnInfo>? masterColumns = null)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step3_CollectWorkItems)}");
            var filesWithNoDO = new List<string>();
            // Pair each source label with a deferred opener that returns the document and whether it must be closed after conversion
            var documentPaths = new List<(string SrcPath, Func<(Document Doc, bool needClose)> OpenDoc)>();

            // Sources are opened in the order they were selected on the picker.
            foreach (var (filePath, cloud) in sourcesInOrder)
            {
                // Each opener is deferred, so a document is opened only when its turn comes in the
                // loop below, after the previous file's pickers are closed.
                if (!string.IsNullOrEmpty(filePath))
                {
                    documentPaths.Add((Path.GetFileName(filePath),
                        () =>
                        {
                            bool needsClose = false;
                            var doc = RdoConverterHelpers.RdoTryGetOrOpenDocument(_uiapp, filePath, out needsClose);
                            return (doc, needsClose);
                        }));
                }
                else if (cloud != null)
                {
                    documentPaths.Add(($"{cloud.DisplayName} [ACC]",
                        () =>
                        {
                            bool needsClose = false;
                            var doc = RdoConverterHelpers.RdoTryGetOrOpenCloudDocument(_uiapp, cloud, out needsClose);
                            return (doc, needsClose);
                        }));
                }
            }

            // Sources are processed in picker order, and that order becomes the order of the work
            // items and of the files placed in the master.
            foreach (var (SrcPath, OpenDoc) in documentPaths)
            {
                // ---- Open source document (local or ACC-cloud) ----
                var (srcDoc,needsClose) = OpenDoc();
                // A source that cannot be opened is skipped without a message.
                if (srcDoc == null) continue;
                var fileStem = SrcPath;

                // Collect all design options from the source doc
                var designOptions = new FilteredElementCollector(srcDoc)
                    .OfClass(typeof(DesignOption))
                    .Cast<DesignOption>()
                    .OrderBy(o => o.Name)
                    .ToList();

                // Files without design options are collected for one message at the end, and
                // closed only if this flow opened them.
                if (designOptions.Count == 0)
                {
                    filesWithNoDO.Add(fileStem);
                    // Close the document only if we opened it
                    RdoConverterHelpers.RdoCloseIfNeeded(srcDoc, needsClose);
                    continue;
                }

                // Auto-detect a facade-brief source and collect its view parameter names
                bool isFacadeSource = DetectFacadeSource(srcDoc, designOptions);
                // View parameter names are gathered only for facade sources. Other files pass null
                // to the picker.
                List<string>? facadeViewParamNames = isFacadeSource ? CollectFacadeViewParamNames(srcDoc) : null;

                // ---- Show options picker ----
                var picker = new RdoPickerDialog(srcDoc, designOptions, multiSelect: true,
                    isFacadeSourceFile: isFacadeSource, facadeViewParamNames: facadeViewParamNames,
                    masterColumns: masterColumns);
                picker.Title = $"GarbeRen — {SrcPath}";
                var wih = new WindowInteropHelper(picker);
                wih.Owner = _uiapp.MainWindowHandle;
                // Cancelling or picking no option skips this file and keeps going with the rest.
                if (picker.ShowDialog() != true || picker.SelectedOptions.Count == 0)
                {
                    RdoConverterHelpers.RdoCloseIfNeeded(srcDoc, needsClose);
                    continue;
                }

                // ---- Resolve To planes (saved in source doc; prompt if missing) ----
                var srcPath = !string.IsNullOrEmpty(srcDoc.PathName) ? srcDoc.PathName : SrcPath;
                ReferencePlane? toPlane1 = null, toPlane2 = null;
                ResolveToPlanes(srcDoc, srcPath, ref toPlane1, ref toPlane2, needsClose);
                // Without both To planes the file is skipped and closed if this flow opened it.
                if (toPlane1 == null || toPlane2 == null)
                {
                    RdoConverterHelpers.RdoCloseIfNeeded(srcDoc, needsClose);
                    continue;
                }

                // Documents kept here stay open until the conversion loop closes those this flow
                // opened.
                sourceWorkItems.Add(new RdoSourceWorkItem
                {
                    SrcPath = srcPath,
                    SrcDoc = srcDoc,
                    NeedsClose = needsClose,
                    SelectedOptions = picker.SelectedOptions,
                    DeleteOriginals = picker.DeleteOriginals,
                    ToPlane1 = toPlane1,
                    ToPlane2 = toPlane2,
                    OptionNameParamName = picker.OptionNameParamName,
                    PrefixParamName = picker.PrefixParamName,
                    IncludeMMByOptionId = picker.IncludeMMOptionIds,
                    OptionGapFt = picker.OptionGapFeet,
                    FileGapFt = picker.FileGapFeet,
                    AppendToColumn = picker.SelectedAppendColumn,
                });
            }

            if (filesWithNoDO.Count > 0)
            {
                MessageBox.Show(
                    $"The following source file(s) contained no Design Options and were skipped:{Environment.NewLine}" +
                    string.Join(Environment.NewLine, filesWithNoDO),
                    "GarbeRen — RDO Converter",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information);
            }

            if (sourceWorkItems.Count == 0)
                return Result.Cancelled;

            return Result.Succeeded;
        }

        /// <summary>
        /// Detects a Facade Brief source file.
        /// A file qualifies when any view plan uses a facade-style prefix (e.g. <c>F01_</c> or <c>F01-</c>)
        /// and no design option is named like 'Option n'.
        /// </summary>
        private static bool DetectFacadeSource(Document srcDoc, List<DesignOption> designOptions)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DetectFacadeSource)}");
            var facadePrefixPattern = new Regex(@"^[A-Z]\d+[_\-]", RegexOptions.IgnoreCase);
            var optionFamilyPattern = new Regex(@"^Option\s+\d+", RegexOptions.IgnoreCase);

            // A facade prefix is one letter, then digits, then "_" or "-", as in "F01_" or "F1-".
            // Only non-template plan views are checked.
            bool hasFacadeViewNaming = new FilteredElementCollector(srcDoc)
                .OfClass(typeof(ViewPlan))
                .Cast<ViewPlan>()
                .Any(v => !v.IsTemplate && facadePrefixPattern.IsMatch(v.Name));

            // Options named 'Option n' indicate a regular design-option file.
            bool hasOptionFamily = designOptions.Any(o => optionFamilyPattern.IsMatch(o.Name));
            // Both conditions must hold. A single option named like "Option 2" marks the file as a
            // regular design-option file.
            return hasFacadeViewNaming && !hasOptionFamily;
        }

        /// <summary>Collects unique String parameter definition names across all facade-prefixed plan views.
        /// These are the parameters hosted on the views that can be promoted into ScopeBox Options.</summary>
        private static List<string> CollectFacadeViewParamNames(Document srcDoc)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(CollectFacadeViewParamNames)}");
            var facadePattern = new System.Text.RegularExpressions.Regex(@"^[A-Z]\d+[_\-]", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            var paramNames = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase);
            foreach (var vp in new FilteredElementCollector(srcDoc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>())
            {
                if (vp.IsTemplate) continue;
                if (!facadePattern.IsMatch(vp.Name)) continue;
                try
                {
                    foreach (Parameter param in vp.Parameters)
                    {
                        if (param != null && param.Definition != null && !string.IsNullOrWhiteSpace(param.Definition.Name))
                        {
                            // Only string-typed parameters are offered, and names are
                            // de-duplicated case-insensitively.
                            if (param.StorageType == StorageType.String)
                                paramNames.Add(param.Definition.Name);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(CollectFacadeViewParamNames)}: Skipped viewport parameter scan — {ex.Message}");
                }
            }
            // Returned in sorted order for display.
            return [.. paramNames.OrderBy(n => n)];
        }

        /// <summary>Load To-planes from settings, verify validity, or prompt user on Pick2Planes dialog box. Saves chosen planes back to doc.</summary>
        private void ResolveToPlanes(Document srcDoc, string srcPath, ref ReferencePlane? toPlane1, ref ReferencePlane? toPlane2, bool needsClose)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ResolveToPlanes)}");
            bool found = RdoReferencePlaneManager.LoadToPlanes(srcDoc, out toPlane1, out toPlane2);
            // Planes saved earlier that no longer exist are treated as not found, and the user is
            // asked to pick again.
            if (found && (!toPlane1!.IsValidObject || !toPlane2!.IsValidObject))
            {
                found = false;
                toPlane1 = toPlane2 = null;
            }

            if (!found)
            {
                var planeDialog = new RdoPlanePickerDialog(srcDoc, System.IO.Path.GetFileName(srcPath));
                var planeHelper = new WindowInteropHelper(planeDialog);
                planeHelper.Owner = _uiapp.MainWindowHandle;
                // Cancelling leaves both planes null, and the caller then skips the file.
                if (planeDialog.ShowDialog() != true)
                {
                    toPlane1 = toPlane2 = null;
                    return;
                }

                toPlane1 = planeDialog.Plane1;
                toPlane2 = planeDialog.Plane2;
                // The picked planes are saved into the source document so later runs can load
                // them. A failed save is only logged, and the picked planes are still used.
                using var ttxSave = new Transaction(srcDoc, "Save RDO Converter To Planes");
                var ttxFail = ttxSave.GetFailureHandlingOptions();
                ttxFail.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                ttxSave.SetFailureHandlingOptions(ttxFail);
                ttxSave.Start();
                try
                {
                    RdoReferencePlaneManager.SaveToPlanes(srcDoc, toPlane1, toPlane2);
                    ttxSave.Commit();
                }
                catch (Exception ex)
                {
                    ttxSave.RollBack();
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ResolveToPlanes)}: Failed to save To planes — {ex.Message}");
                }
            }
        }
    }
}
