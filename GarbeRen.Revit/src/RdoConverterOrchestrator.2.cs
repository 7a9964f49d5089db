/*
 * Converts selected design options from one or more source models into a single master model,
 * guiding the user through dialogs and collecting per-option results. Run calls the steps in a
 * fixed order: pick the master path, scan existing master columns, pick sources, collect work
 * items, open or create the master, compute the first origin X, consolidate views, run the
 * conversion loop, expand crop boxes, save, register the master in garberen.xml and optionally
 * publish it to the cloud. Data moves between steps as RdoSourceWorkItem lists, a renamed-view map
 * and a growing RdoConvertResult list. The only shared state is the UIApplication field.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.RDO_Converter;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;

namespace GarbeRen.Revit
{
    /// <summary>
    /// The one field is the UIApplication passed to the constructor. Methods use it to give dialogs
    /// and progress windows Revit's main window as owner, and to open, activate and enumerate
    /// documents.
    /// </summary>
    internal class RdoConverterOrchestrator
    {
        private readonly UIApplication _uiapp;

        // ── Step 6: Conversion loop ───────────────────────────────────────────

        private void Step6_ConversionLoop(
            Document                                              destDoc,
            List<RdoSourceWorkItem>                               sourceWorkItems,
            double                                                masterOriginX,
            ref Element                                           lastScopeBox,
            List<RdoConvertResult>                                convertResults,
            Dictionary<string, ElementId>                         renamedViewMap  = null,
            string                                                lspecfile       = "")
        {
            // Converts each selected option of each work item into destDoc. Work items are taken
            // in list order, then set-groups and options in the order BuildSetGroups returns. One
            // result per option is appended to convertResults, and lastScopeBox ends as the scope
            // box of the last successful conversion. masterOriginX is a by-value parameter, so the
            // per-file updates made here stay local. The seen-name set, the set counter, the
            // populated-elevation set and the converted-id list are declared outside the work-item
            // loop because they must span all files.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6_ConversionLoop)}");

            // The progress total counts every selected option, including ones later skipped as
            // already converted. For example, work items with 3 and 2 selected options give a
            // total of 5.
            int totalOptions = sourceWorkItems.Sum(w => w.SelectedOptions.Count);
            RdoProgressWindow progressWindow = new RdoProgressWindow(totalOptions);
            // Setting the interop Owner to Revit's main window handle makes Revit the owner of the
            // WPF progress window, so it stays in front of Revit while the loop runs.
            WindowInteropHelper progressHelper = new WindowInteropHelper(progressWindow);
            progressHelper.Owner = _uiapp.MainWindowHandle;
            progressWindow.Show();

            int              globalOptionCount    = 0;
            // The previous IgnoreWarnings value is captured here and restored in the finally
            // block. The flag is therefore true only while the loop runs, even if a conversion
            // throws.
            bool             oldIgnoreWarnings    = ExtApp.thisApp.IgnoreWarnings;
            ExtApp.thisApp.IgnoreWarnings = true;

            // Track XML row names across all source files so later files don't
            // overwrite dependent-view rows written by earlier files.
            HashSet<string>  xmlSeenOptNames      = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            // Running count of MM set-groups processed across all source files so far.
            // Used to compute the correct absolute SetIndex (and therefore Y position)
            // for MM options in each source file independently.
            int              globalSetCount       = 0;

            // ── Elevation views already populated, shared across all conversions ──
            HashSet<ElementId> elevViewsAlreadyPopulated = new HashSet<ElementId>();

            // ── Collect design option Ids that were successfully converted ──
            List<ElementId> convertedOptionIds = new List<ElementId>();

            // There is no catch here. An exception from any step restores the flag, closes the
            // progress window and then propagates to Run's catch, and the Step 6d cleanup below is
            // not reached.
            try
            {
                foreach (RdoSourceWorkItem workItem in sourceWorkItems)
                {
                    // ── Activate source document in Revit UI ─────────────────
                    Document srcDoc = workItem.SrcDoc;
                    string   srcPath = workItem.SrcPath;

                    // Activation failures are only logged, and the loop carries on with the
                    // Document already held by the work item.
                    ActivateSourceDoc(srcPath);

                    // ── Sync any missing views from source into master ────────
                    SyncViewsToMaster(srcDoc, destDoc, srcPath, convertResults);

                    // ── Write garberen.xml rows for this source file ───────────
                    WriteXmlForWorkItem(srcDoc, destDoc, workItem, xmlSeenOptNames, srcPath, convertResults, lspecfile);

                    // ── Build ordered list of (MM set-group, options) ─────────
                    List<(ElementId, string, List<DesignOption>)> setGroups = BuildSetGroups(srcDoc, workItem.SelectedOptions);
                    // setCount is kept for the isLastOption test and for advancing globalSetCount
                    // once this file's options are done.
                    int setCount = setGroups.Count;

                    // ── Snapshot src parent plan views for the bulk-copy path ──
                    bool             isFacadeSource = workItem == sourceWorkItems[0];
                    List<ViewPlan>   srcPlanViews   = null;
                    // Only the first work item can take the facade path. For later items
                    // srcPlanViews stays null, which makes DetectFacadePrefix return null at once.
                    // The plan-view snapshot is taken once per file and reused for each of its
                    // options.
                    if (isFacadeSource)
                        srcPlanViews = new FilteredElementCollector(srcDoc)
                                            .OfClass(typeof(ViewPlan))
                                            .Cast<ViewPlan>()
                                            .Where(v => !v.IsTemplate)
                                            .ToList();

                    // ── Convert each MM option set-group in this file ──────────
                    for (int setIndex = 0; setIndex < setGroups.Count; setIndex++)
                    {
                        (ElementId setId, string setName, List<DesignOption> optGroup) sg = setGroups[setIndex];

                        // Options inside a set-group are already sorted by name, so optionIndex is
                        // the option's row within its group and is fed to ComputeOptionPlacement.
                        for (int optionIndex = 0; optionIndex < sg.optGroup.Count; optionIndex++)
                        {
                            DesignOption selectedOption = sg.optGroup[optionIndex];
                            // The counter is incremented before the already-converted check, so
                            // skipped options still advance the progress count and the numbering
                            // stays aligned with totalOptions.
                            globalOptionCount++;
                            // This is true only for the final option of the final set-group of the
                            // final work item. For example, if the last file holds two groups of 3
                            // and 2 options, only setIndex 1 with optionIndex 1 qualifies.
                            bool isLastOption = workItem == sourceWorkItems[sourceWorkItems.Count - 1]
                                                && setIndex == setCount - 1
                                                && optionIndex == sg.optGroup.Count - 1;
                            string designOptionNameRaw = selectedOption.Name;

                            // A new empty set is created for each option, so names computed for
                            // earlier options are not visible to ComputeDisplayName here.
                            HashSet<string> localSetOptNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                            string expectedCode = RdoNamingService.ComputeDisplayName(srcDoc, selectedOption, localSetOptNames);
                            // rootedName is the code generated from the sanitised display name. It
                            // is the key CheckAlreadyConverted looks up in the master and is
                            // passed on as the expected code. expectedCode, which holds the
                            // display name, labels progress and becomes DisplayName in the
                            // context.
                            string rootedName   = RdoNamingService.GenerateCode(RdoNamingService.SanitizeOptionName(expectedCode));

                            // The progress label combines the display name, the set name and the
                            // source file name without extension, and the step bar is reset to 0
                            // for this option.
                            progressWindow.SetOption($"{expectedCode}  ({sg.setName})  [{Path.GetFileNameWithoutExtension(srcPath)}]", globalOptionCount);
                            progressWindow.SetStep("Checking…", 0);

                            // ── Skip if already converted in the master ────────
                            RdoConvertResult alreadyDone = RdoScopeBoxManager.CheckAlreadyConverted(destDoc, rootedName);
                            // An option whose code already exists in the master is not converted
                            // again. The returned result is relabelled with this option's name and
                            // set, then recorded. Because of the continue, the option gets no
                            // placement, does not bump an append column's RowCount and is never
                            // queued for deletion.
                            if (alreadyDone != null && alreadyDone.AlreadyConverted)
                            {
                                alreadyDone.OptionName    = selectedOption.Name;
                                alreadyDone.RevitOptionName = selectedOption.Name;
                                alreadyDone.SetName       = sg.setName;
                                convertResults.Add(alreadyDone);
                                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6_ConversionLoop)}: '{selectedOption.Name}' already converted - skipping.");
                                continue;
                            }

                            // Step text from the conversion service is forwarded straight to the
                            // progress window's step line.
                            Action<string, int> forwardCallback = (txt, n) => progressWindow.SetStep(txt, n);

                            // ── Per-option facade winning prefix ──
                            bool isFacadeForThisOption = isFacadeSource;
                            // A per-option copy of the facade flag is passed by ref, so a failed
                            // prefix detection switches only this option to the non-facade copy;
                            // the next option of the same file starts from isFacadeSource again.
                            // After this, the option is placed, its context is built and
                            // RunConversion appends its result. The last entry of convertResults
                            // is therefore this option's result when the loop decides whether to
                            // queue the option for deletion.
                            string facadeWinningPrefix = DetectFacadePrefix(srcDoc, srcPlanViews, selectedOption, workItem, ref isFacadeForThisOption);

                            // ── Compute origin, facadeSlotIndex, optGap, fileGap ──
                            (int globalSetIndex, int optionIndex, double originX, double optGap, double fileGap) placement =
                                ComputeOptionPlacement(workItem, globalSetCount, setIndex, optionIndex, masterOriginX, rootedName);

                            // ── Assemble context and call service ─────────────
                            RdoConvertContext ctx = BuildConvertContext(
                                srcDoc, destDoc, selectedOption, workItem, expectedCode, rootedName, placement,
                                isLastOption, isFacadeForThisOption, facadeWinningPrefix, forwardCallback,
                                renamedViewMap, elevViewsAlreadyPopulated);

                            // ── Route through RunConversion (Stopwatch + MM highlight + result) ──
                            RunConversion(ctx, destDoc, selectedOption, sg.setName, globalOptionCount,
                                          progressWindow, ref lastScopeBox, convertResults);

                            // Collect option Id for post-conversion cleanup
                            if (workItem.DeleteOriginals && ctx.Transform.TargetOptInDestEarly != null && convertResults[convertResults.Count - 1].IsSuccess)
                                convertedOptionIds.Add(ctx.Transform.TargetOptInDestEarly.Id);
                        }
                    }

                    // ── Advance global set counter by this file's set count ────
                    globalSetCount += setCount;

                    // ── Update master origin to land exactly at fileGapFt after last scopebox ──
                    if (workItem.AppendToColumn == null)
                        masterOriginX = UpdateMasterOriginX(destDoc, srcPath, masterOriginX, workItem.FileGapFt);

                    // ── Close source doc if we opened it ──────────────────────
                    RdoConverterHelpers.RdoCloseIfNeeded(srcDoc, workItem.NeedsClose);
                }
            }
            finally
            {
                // Restores the captured IgnoreWarnings value whether the loop finished or threw.
                ExtApp.thisApp.IgnoreWarnings = oldIgnoreWarnings;
                // The progress window is closed here, before the cleanup transaction below runs.
                progressWindow.CloseWindow();
            }

            // ── Step 6d: Delete converted design options and related elements ──
            if (sourceWorkItems.Count > 0 && sourceWorkItems.Any(w => w.DeleteOriginals))
            {
                // Cleanup runs when any work item asked to delete originals. Only option Ids from
                // successful conversions of such items were collected as candidates, and an empty
                // list makes DeleteConvertedDesignOptions return with no messages.
                try
                {
                    // Any returned message, including the note about a kept primary option, is
                    // reported as one extra result row rather than failing the run.
                    List<string> cleanupErrors = DeleteConvertedDesignOptions(destDoc, convertedOptionIds);
                    if (cleanupErrors.Count > 0)
                    {
                        RdoConvertResult cleanupResult = new RdoConvertResult {
                            OptionName   = "Design Option Cleanup",
                            SetName      = "Post-Conversion Cleanup",
                            CleanupErrors = cleanupErrors
                        };
                        convertResults.Add(cleanupResult);
                    }
                }
                catch (Exception ex)
                {
                    // An unexpected exception from cleanup is logged and turned into a result row,
                    // so the conversion results already gathered still reach the result dialog.
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6_ConversionLoop)}: Cleanup of remaining design options failed - {ex.Message}");
                    RdoConvertResult cleanupResult = new RdoConvertResult {
                        OptionName = "Design Option Cleanup",
                        SetName = "Post-Conversion Cleanup",
                        CleanupErrors = new List<string> { $"Cleanup failed: {ex.Message}" }
                    };
                    convertResults.Add(cleanupResult);
                }
            }
        }

        /// <summary>
        /// Makes the source file the active Revit document by path. A failure to open or activate
        /// it is logged as a warning and swallowed, so the caller keeps working with the work
        /// item's Document object.
        /// </summary>
        private void ActivateSourceDoc(string srcPath)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ActivateSourceDoc)}");

            // Ensure source file is the active document in the Revit UI.
            try
            {
                _uiapp.OpenAndActivateDocument(srcPath);
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ActivateSourceDoc)}: Could not activate source doc '{Path.GetFileName(srcPath)}' - {ex.Message}");
            }
        }

        /// <summary>
        /// Copies views that exist in the source but not in the master, inside one master
        /// transaction. On success the copied count is logged. On any exception the transaction is
        /// rolled back so no partial copy stays, and the user is warned that detail elements for
        /// missing views will be skipped; the conversion loop still continues.
        /// </summary>
        private void SyncViewsToMaster(
            Document                 srcDoc,
            Document                 destDoc,
            string                   srcPath,
            List<RdoConvertResult>   convertResults)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(SyncViewsToMaster)}");

            using (Transaction syncTx = new Transaction(destDoc, "RDO: Copy missing views from source into master"))
            {
                // The suppress-warnings preprocessor is attached before Start, so it covers
                // everything done in this transaction.
                FailureHandlingOptions syncFhOpts = syncTx.GetFailureHandlingOptions();
                syncFhOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                syncTx.SetFailureHandlingOptions(syncFhOpts);
                syncTx.Start();
                try
                {
                    // EnsureViewsInMaster returns how many views it copied, and that number is
                    // only logged.
                    int synced = RdoConverterService.EnsureViewsInMaster(srcDoc, destDoc);
                    syncTx.Commit();
                    Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(SyncViewsToMaster)}: '{Path.GetFileName(srcPath)}' - {synced} views copied into master");
                }
                catch (Exception ex)
                {
                    syncTx.RollBack();
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(SyncViewsToMaster)}: failed for '{Path.GetFileName(srcPath)}' - {ex.Message}");
                    MessageBox.Show(
                        $"Warning: Could not copy missing views from '{Path.GetFileName(srcPath)}' into the master.{Environment.NewLine}{Environment.NewLine}" +
                        $"Detail elements for views that do not exist in the master will be skipped.{Environment.NewLine}{Environment.NewLine}" +
                        $"Details: {ex.Message}",
                        "GarbeRen - RDO Converter",
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                }
            }
        }

        /// <summary>
        /// Writes garberen.xml rows for this file's selected options through RdoXmlWriterService,
        /// using the seen-name set the loop keeps across all work items. Errors come back through
        /// the ref string rather than as an exception. A non-empty value becomes a FatalError
        /// result named after the xml file and the source file.
        /// </summary>
        private void WriteXmlForWorkItem(
            Document                 srcDoc,
            Document                 destDoc,
            RdoSourceWorkItem        workItem,
            HashSet<string>          xmlSeenOptNames,
            string                   srcPath,
            List<RdoConvertResult>   convertResults,
            string                   lspecfile)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(WriteXmlForWorkItem)}");

            // The error string starts empty, so only a message set by the writer marks a failure.
            string rdoXmlError = string.Empty;
            RdoXmlWriterService.WriteToGarbeRenXml(
                srcDoc,
                destDoc,
                workItem.SelectedOptions,
                xmlSeenOptNames,
                ref rdoXmlError,
                lspecfile);
            if (!string.IsNullOrEmpty(rdoXmlError))
            {
                convertResults.Add(new RdoConvertResult {
                    OptionName  = $"garberen.xml ({Path.GetFileName(srcPath)})",
                    FatalError  = rdoXmlError
                });
            }
        }

        // ── Detect facade winning prefix for a single option ──

        private static string DetectFacadePrefix(
            Document           srcDoc,
            List<ViewPlan>     srcPlanViews,
            DesignOption       selectedOption,
            RdoSourceWorkItem  workItem,
            ref bool           isFacadeSource)
        {
            // Returns null without scanning when the option is not on the facade path or no plan
            // views were snapshotted, leaving the flag untouched. Otherwise it asks
            // RdoConverterService for the winning prefix, using the work item's option-name and
            // prefix parameter names. A null answer is logged and clears the caller's flag, which
            // sends this option down the non-facade copy that takes all views.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DetectFacadePrefix)}");

            if (!isFacadeSource || srcPlanViews == null)
                return null;

            // The option is matched by its name against the snapshot of the source's non-template
            // plan views.
            string prefix = RdoConverterService.DetectFacadeWinningPrefix(
                srcDoc,
                srcPlanViews,
                selectedOption.Name,
                null,
                workItem.OptionNameParamName,
                workItem.PrefixParamName);

            if (prefix == null)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.DetectFacadePrefix: [{selectedOption.Name}] All prefix auto-detect strategies failed - falling back to non-facade copy (all views)");
                // Mutate the caller-supplied flag so the conversion loop uses non-facade copy
                isFacadeSource = false;
            }
            return prefix;
        }

        // ── Compute master-lattice placement (optionIndex, originX, optGap, fileGap) ─

        private (int globalSetIndex, int optionIndex, double originX, double optGap, double fileGap)
            ComputeOptionPlacement(
                RdoSourceWorkItem workItem,
                int               globalSetIndex,
                int               setIndex,
                int               optionIndex,
                double            masterOriginX,
                string            expectedCode)
        {
            // Returns where an option lands in the master layout. Normal mode keeps the option's
            // index, the travelling masterOriginX and the work item's gaps, and sets the first
            // tuple element to globalSetIndex + setIndex. For example, after earlier files
            // contributed 3 set-groups, this file's second group (setIndex 1) gets 4. Append mode
            // replaces all of these values from the chosen master column. The last parameter is
            // used only in the log line.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ComputeOptionPlacement)}");

            int    facadeSlotLocal  = globalSetIndex + setIndex;
            int    optionIndexFinal = optionIndex;
            double originXFinal     = masterOriginX;
            double optGapFinal      = workItem.OptionGapFt;
            double fileGapFinal     = workItem.FileGapFt;

            // Append mode works on the column object shared through the work item, and that
            // object's RowCount is increased at the end of this block.
            if (workItem.AppendToColumn != null)
            {
                // Append mode: stack below the target column using its X centre and row count.
                // toCentreMid = intersection of the two To planes (the anchor point on the to-line).
                RdoAppendColumnInfo targetCol  = workItem.AppendToColumn;
                XYZ toCentreMid = null;
                if (workItem.ToPlane1 != null && workItem.ToPlane2 != null)
                    toCentreMid = ProjectTools.GetIntersect(
                        ProjectTools.GetLineFromRefPlane(workItem.ToPlane1),
                        ProjectTools.GetLineFromRefPlane(workItem.ToPlane2));
                // Without both To planes the anchor X is 0, so the origin becomes the column's X
                // centre itself.
                double toCentreX = toCentreMid != null ? toCentreMid.X : 0.0;
                // Subtracting the anchor X puts the option's To point on the column centre. For
                // example, an XCentre of 500 ft and an anchor X of 20 ft give an originX of 480
                // ft.
                originXFinal    = targetCol.XCentre - toCentreX;
                // Appended options take set index 0 and a zero file gap in the context, while the
                // row gap comes from the spacing measured when the column was scanned.
                facadeSlotLocal = 0;
                // The new option takes the next free row. A column scanned with 3 rows gives
                // optionIndex 3, and because RowCount is then bumped to 4, a second option
                // appended to the same column in this run gets 4.
                optionIndexFinal= targetCol.RowCount;
                optGapFinal     = targetCol.OptionGapFt;
                fileGapFinal    = 0.0;
                targetCol.RowCount++;
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ComputeOptionPlacement)}: Append '{expectedCode}' to column '{targetCol.DisplayLabel}', " +
                    $"originX={originXFinal:F1}, optionIndex={optionIndexFinal}, optGap={optGapFinal:F1}");
            }

            return (facadeSlotLocal, optionIndexFinal, originXFinal, optGapFinal, fileGapFinal);
        }

        // ── Build RdoConvertContext from already-computed placement values ────

        private static RdoConvertContext BuildConvertContext(
            Document              srcDoc,
            Document              destDoc,
            DesignOption          selectedOption,
            RdoSourceWorkItem     workItem,
            string                displayName,
            string                expectedCode,
            (int globalSetIndex, int optionIndex, double originX, double optGap, double fileGap) placement,
            bool                  isLastOpt,
            bool                  isFacadeSource,
            string                winningPrefix,
            Action<string, int>   stepCb,
            Dictionary<string, ElementId> renamedViewMap,
            HashSet<ElementId>    elevViewsAlreadyPopulated)
        {
            // Copies the loop's computed values into a new RdoConvertContext. Only Inputs is
            // filled; ctx.Transform, which the loop reads after RunConversion, is not set here.
            // The loop passes its display name as displayName and the generated code as
            // expectedCode. The elevation-view set is the same instance for every option, so views
            // marked as populated by one conversion are seen by later ones.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(BuildConvertContext)}");

            // MM content is included only when the work item has an IncludeMMByOptionId collection
            // and it contains this option's Id; a null collection means false.
            bool includeMMForThisOption =
                workItem.IncludeMMByOptionId != null &&
                workItem.IncludeMMByOptionId.Contains(selectedOption.Id);

            return new RdoConvertContext
            {
                Inputs = new ConversionInputs
                {
                    Doc                      = srcDoc,
                    DestDoc                  = destDoc,
                    TargetOption             = selectedOption,
                    ToPlane1                 = workItem.ToPlane1,
                    ToPlane2                 = workItem.ToPlane2,
                    DisplayName              = displayName,
                    SetIndex                 = placement.globalSetIndex,
                    OptionIndex              = placement.optionIndex,
                    DeleteOriginals          = workItem.DeleteOriginals,
                    ExpectedCode             = expectedCode,
                    StepCallback             = stepCb,
                    IsLastOption             = isLastOpt,
                    MasterOriginX            = placement.originX,
                    IsFacadeSource           = isFacadeSource,
                    RenamedViewMap           = renamedViewMap,
                    IncludeMMForThisOption   = includeMMForThisOption,
                    FacadeWinningPrefix      = winningPrefix,
                    OptionGapFt              = placement.optGap,
                    FileGapFt                = placement.fileGap,
                    ElevViewsAlreadyPopulated = elevViewsAlreadyPopulated
                }
            };
        }

        // ── Run conversion: Stopwatch, RDOConvertToDestDoc, progress, MM highlight, result ──

        private void RunConversion(
            RdoConvertContext        ctx,
            Document                 destDoc,
            DesignOption             selectedOption,
            string                   setName,
            int                      optionNumber,
            RdoProgressWindow        progressWindow,
            ref Element              lastScopeBox,
            List<RdoConvertResult>   convertResults)
        {
            // Runs ConvertDesignOption for one context and stamps the result with the elapsed time
            // and set name. It then advances the progress window and highlights any copied MM
            // elements. The result is appended to convertResults as the last step, which the loop
            // relies on when it reads the final entry. A failed result is kept too; it is only
            // logged and leaves lastScopeBox unchanged.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(RunConversion)}");

            // Timing covers only the conversion call, not the highlight pass that follows.
            Stopwatch optionStopwatch = Stopwatch.StartNew();
            RdoConvertResult optResult = RdoConverterService.ConvertDesignOption(ctx);
            optionStopwatch.Stop();
            optResult.ElapsedTime = optionStopwatch.Elapsed;
            optResult.SetName = setName;

            // Marks this option complete in the progress window before the highlight pass runs.
            progressWindow.CompleteOption(optionNumber);

            // ── Highlight copied MM elements (after conversion, before window closes) ──
            if (optResult.CopiedMMIds.Count > 0)
                Step6c_HighlightMMElements(destDoc, optResult.CopiedMMIds, selectedOption.Name, optResult.CopiedMMGroupId);

            // The highlight above runs whether or not the conversion succeeded, as long as MM ids
            // were copied, whereas lastScopeBox moves only on success.
            if (optResult.IsSuccess)
                lastScopeBox = optResult.ScopeBox;
            else
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(RunConversion)}: ConvertDesignOption failed for '{selectedOption.Name}' - {optResult.FatalError}");
            }

            convertResults.Add(optResult);
        }

        // ── Build MM set-group list: (setId, setName, options-in-set) ─────────

        private List<(ElementId setId, string setName, List<DesignOption> options)>
            BuildSetGroups(Document srcDoc, List<DesignOption> selectedOptions)
        {
            // Groups the selected options by their OPTION_SET_ID and names each group after its
            // set element, then sorts groups and options case-insensitively by name. For example,
            // options B2 and A1 in set Roof and C in set Facade give Facade [C] followed by Roof
            // [A1, B2]. Options without the parameter share one group keyed by InvalidElementId
            // and named Unknown Set. A set whose element cannot be found keeps its own group but
            // is also named Unknown Set.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(BuildSetGroups)}");

            List<(ElementId setId, string setName, List<DesignOption> options)> groups = new List<(ElementId, string, List<DesignOption>)>();

            foreach (DesignOption opt in selectedOptions)
            {
                Parameter setIdParam = opt.get_Parameter(BuiltInParameter.OPTION_SET_ID);
                ElementId setId      = setIdParam != null ? setIdParam.AsElementId() : ElementId.InvalidElementId;

                (ElementId setId, string setName, List<DesignOption> options) existing =
                    groups.FirstOrDefault(g => g.setId == setId);

                // The tuple returned by FirstOrDefault is a copy, but its options list is the same
                // List instance held in groups, so adding to it updates the stored group. A
                // default tuple, whose options is null, means no group matched.
                if (existing.options != null)
                {
                    existing.options.Add(opt);
                }
                else
                {
                    string setName = "Unknown Set";
                    if (setId != null && setId != ElementId.InvalidElementId)
                    {
                        Element setElem = srcDoc.GetElement(setId);
                        if (setElem != null) setName = setElem.Name;
                    }
                    groups.Add((setId, setName, new List<DesignOption> { opt }));
                }
            }

            // Sort groups and options within each group alphabetically
            groups = groups.OrderBy(g => g.setName, StringComparer.OrdinalIgnoreCase).ToList();
            // The deconstruction discards the id and name and sorts each group's list in place, so
            // the new order is visible through groups.
            foreach ((_, _, List<DesignOption> opts) in groups)
                opts.Sort((a, b) => string.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase));

            return groups;
        }

        // ── Update masterOriginX after a source file using fileGapFt ──────────

        private double UpdateMasterOriginX(
            Document destDoc,
            string   srcPath,
            double   currentOriginX,
            double   fileGapFt)
        {
            // Moves the origin for the next source file to the right of everything placed so far;
            // the loop calls it only for work items without an append column. A file gap of
            // exactly 0 keeps the origin. Otherwise the largest scope box Max.X in the master is
            // found and the gap is added, with 300 ft used when the gap is NaN or negative. For
            // example, a max X of 1200 ft with a 150 ft gap gives 1350 ft. With no scope boxes the
            // origin is unchanged.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdateMasterOriginX)}");

            // Append mode sentinel: keep masterOriginX unchanged.
            if (!double.IsNaN(fileGapFt) && fileGapFt == 0.0)
            {
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdateMasterOriginX)}: Append mode - keeping origin X = {currentOriginX:F1} ft after '{Path.GetFileName(srcPath)}'");
                return currentOriginX;
            }

            // Scan destDoc for the current max X so the next source starts at maxX + fileGap.
            List<Element> scopeBoxes = new FilteredElementCollector(destDoc)
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .WhereElementIsNotElementType()
                .ToList();

            // MinValue marks that no bounding box was read. It stays that way when there are no
            // scope boxes or none of them has a bounding box.
            double maxX = double.MinValue;
            foreach (Element sb in scopeBoxes)
            {
                BoundingBoxXYZ bb = sb.get_BoundingBox(null);
                if (bb != null && bb.Max.X > maxX) maxX = bb.Max.X;
            }

            if (maxX > double.MinValue)
            {
                // NaN fails both tests, and so does a negative gap, leaving the 300 ft default; a
                // zero gap never reaches this line.
                double gap      = (!double.IsNaN(fileGapFt) && fileGapFt > 0) ? fileGapFt : 300.0;
                double newOriginX = maxX + gap;
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdateMasterOriginX)}: " +
                    $"After '{Path.GetFileName(srcPath)}' max X = {maxX:F1} ft, next origin X = {newOriginX:F1} ft (gap={gap:F1})");
                return newOriginX;
            }
            return currentOriginX; // unchanged if no scope boxes found
        }

        // ── Step 6b: Expand all new plan view crop boxes to cover placed geometry ─

        private void Step6b_ExpandCropBoxes(Document destDoc)
        {
            // Uncrops all plan views in the master. It takes the union of all scope box bounding
            // boxes and widens it by 50 ft on every side. That box is written to each non-template
            // plan view in one transaction. For example, scope boxes spanning X 0 to 1350 ft give
            // a crop from -50 to 1400 ft. Per-view errors are logged inside UpdatePlanViewCropBox,
            // a transaction failure rolls back all views, and nothing here is rethrown.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6b_ExpandCropBoxes)}");

            try
            {
                List<Element> allScopeBoxes = new FilteredElementCollector(destDoc)
                    .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                    .WhereElementIsNotElementType()
                    .ToList();

                // Without scope boxes there is no extent to compute, and no transaction is opened.
                if (allScopeBoxes.Count == 0) return;

                // Compute combined bounding box of all placed scope boxes (with 50 ft margin)
                double minX = double.MaxValue, maxX = double.MinValue;
                double minY = double.MaxValue, maxY = double.MinValue;
                double minZ = double.MaxValue, maxZ = double.MinValue;
                foreach (Element sb in allScopeBoxes)
                {
                    BoundingBoxXYZ bb = sb.get_BoundingBox(null);
                    if (bb == null) continue;
                    if (bb.Min.X < minX) minX = bb.Min.X;
                    if (bb.Min.Y < minY) minY = bb.Min.Y;
                    if (bb.Min.Z < minZ) minZ = bb.Min.Z;
                    if (bb.Max.X > maxX) maxX = bb.Max.X;
                    if (bb.Max.Y > maxY) maxY = bb.Max.Y;
                    if (bb.Max.Z > maxZ) maxZ = bb.Max.Z;
                }

                // The 50 ft margin is applied on X, Y and Z alike, so the crop also extends below
                // and above the boxes.
                XYZ cropMin = new XYZ(minX - 50.0, minY - 50.0, minZ - 50.0);
                XYZ cropMax = new XYZ(maxX + 50.0, maxY + 50.0, maxZ + 50.0);

                // Expand crop boxes on all existing plan views
                List<ViewPlan> allPlanViews = new FilteredElementCollector(destDoc)
                    .OfClass(typeof(ViewPlan))
                    .Cast<ViewPlan>()
                    .Where(vp => vp is ViewPlan && vp.IsValidObject && !vp.IsTemplate)
                    .ToList();

                if (allPlanViews.Count == 0) return;

                // A single transaction for all views means a failure outside the per-view catches
                // rolls back every crop change together.
                using (Transaction cropExpandTx = new Transaction(destDoc, "RDO: Expand view crop boxes"))
                {
                    FailureHandlingOptions fhOpts = cropExpandTx.GetFailureHandlingOptions();
                    fhOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                    cropExpandTx.SetFailureHandlingOptions(fhOpts);
                    cropExpandTx.Start();
                    try
                    {
                        int sbClearedCount = 0;
                        int cropExpandedCount = 0;
                        foreach (ViewPlan vp in allPlanViews)
                            UpdatePlanViewCropBox(vp, cropMin, cropMax, ref sbClearedCount, ref cropExpandedCount);

                        // The commit happens even when some views were skipped by
                        // UpdatePlanViewCropBox's own catch; the logged counts show how many views
                        // were changed.
                        cropExpandTx.Commit();
                        Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6b_ExpandCropBoxes)}: uncropped {allPlanViews.Count} plan view(s): cleared scope box crop on {sbClearedCount}, expanded+deactivated crop box on {cropExpandedCount}");
                    }
                    catch (Exception ex)
                    {
                        cropExpandTx.RollBack();
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6b_ExpandCropBoxes)}: View crop box expansion failed - {ex.Message}");
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6b_ExpandCropBoxes)}: View crop box expansion outer error - {ex.Message}");
            }
        }

        private void UpdatePlanViewCropBox(ViewPlan vp, XYZ cropMin, XYZ cropMax,
                                           ref int sbClearedCount, ref int cropExpandedCount)
        {
            // Uncrops one plan view inside the caller's transaction. Any scope box crop assignment
            // is removed first. The crop box is then set to the combined extent, and both cropping
            // and crop-box display are turned off. Each counter is increased only after its step
            // succeeds. Any failure is logged, so the caller moves on to the next view.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdatePlanViewCropBox)}");

            try
            {
                // Step 1: Clear any scope box crop boundary assignment (VIEWER_VOLUME_OF_INTEREST_CROP).
                // If a view is cropped to a scope box, CropBoxActive = true has no visible effect —
                // the scope box boundary takes precedence. We must clear this first.
                Parameter sbParam = vp.get_Parameter(BuiltInParameter.VIEWER_VOLUME_OF_INTEREST_CROP);
                if (sbParam != null && sbParam.AsElementId() != ElementId.InvalidElementId)
                {
                    try
                    {
                        sbParam.Set(ElementId.InvalidElementId);
                        sbClearedCount++;
                    }
                    catch (Exception sbEx)
                    {
                        Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdatePlanViewCropBox)}: Could not clear scope box crop param on viewport '{vp.Name}' - {sbEx.Message}");
                    }
                }

                // Step 2: Set expanded crop box and ensure it is not active/visible.
                BoundingBoxXYZ newCrop = new BoundingBoxXYZ { Min = cropMin, Max = cropMax };
                vp.CropBoxActive  = true;   // temporarily enable to allow setting the crop shape
                vp.CropBox        = newCrop;
                vp.CropBoxActive  = false;  // deactivate so no crop box boundary is shown
                vp.CropBoxVisible = false;  // suppress grip display
                // This count increases only when all four crop property writes above succeeded.
                cropExpandedCount++;
            }
            catch (Exception vpEx)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(UpdatePlanViewCropBox)}: Could not update view '{vp.Name}' - {vpEx.Message}");
            }
        }

        // ── Step 6c: Highlight MM elements in red across all views ────────────

        private void Step6c_HighlightMMElements(Document destDoc, List<ElementId> mmIds, string optionName, ElementId mmGroupId = null)
        {
            // Paints the MM elements copied for one option red in the master's plan views and in
            // one 3D view. It builds a red override and expands the ids with instances hosted on
            // or nested in them. The override is applied per element and view in one transaction,
            // and also to the copied group when an id for it is given. Individual override
            // failures are logged and skipped, and any other error is logged and swallowed.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}");

            // A null or empty id list returns before any collector or transaction work.
            if (mmIds == null || mmIds.Count == 0) return;

            try
            {
                // ── 1. Build the red override graphic settings ────────────────
                //
                //   SurfaceForegroundPattern / Color — fill on projected surfaces.
                //   CutForegroundPattern / Color     — fill on cut surfaces.
                //   ProjectionLineColor              — projected outline lines.
                //   CutLineColor                     — cut outline lines.
                //   Halftone = false                 — so the red is not washed out.

                Color red = new Color(255, 0, 0);

                // Use the first solid-fill pattern in the doc for the fills. If none
                // is found, only the line colours are overridden.
                FillPatternElement solidFill = new FilteredElementCollector(destDoc)
                    .OfClass(typeof(FillPatternElement))
                    .Cast<FillPatternElement>()
                    .FirstOrDefault(fpe => fpe.GetFillPattern().IsSolidFill);

                OverrideGraphicSettings ogs = new OverrideGraphicSettings();

                if (solidFill != null)
                {
                    ogs.SetSurfaceForegroundPatternId(solidFill.Id);
                    ogs.SetSurfaceForegroundPatternColor(red);
                    ogs.SetCutForegroundPatternId(solidFill.Id);
                    ogs.SetCutForegroundPatternColor(red);
                }

                ogs.SetProjectionLineColor(red);
                ogs.SetCutLineColor(red);
                ogs.SetHalftone(false);

                // ── 2. Collect target views ───────────────────────────────────
                List<View> invalidViews = CollectHighlightTargetViews(destDoc);

                // Without target views the method returns before expanding ids or starting a
                // transaction.
                if (invalidViews.Count == 0)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: no target views found for MM highlight");
                    return;
                }

                // ── 2b. Expand mmIds with hosted elements (windows, doors, etc.) ──
                List<ElementId> hostedIds;
                // allIds holds the direct ids plus the hosted ones; hostedIds is returned
                // separately only for the count in the log.
                List<ElementId> allIds = ExpandWithHostedElements(destDoc, mmIds, optionName, out hostedIds);

                // ── 3. Apply overrides in a transaction ───────────────────────
                int overridesSet = 0;

                using (Transaction highlightTx = new Transaction(destDoc,
                    $"RDO: Highlight MM elements for {optionName}"))
                {
                    // Here the suppress-warnings preprocessor is attached after Start, unlike in
                    // the other transactions in this class.
                    highlightTx.Start();

                    FailureHandlingOptions fhOpts = highlightTx.GetFailureHandlingOptions();
                    fhOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                    highlightTx.SetFailureHandlingOptions(fhOpts);

                    try
                    {
                        // Views that do not allow graphics overrides are skipped entirely, so
                        // overridesSet counts only element and view pairs that were actually set.
                        foreach (View view in invalidViews)
                        {
                            // Skip views that don't allow overrides.
                            if (!view.AreGraphicsOverridesAllowed()) continue;

                            // Each element is tried on its own, so an element that cannot take an
                            // override in this view does not stop the others.
                            foreach (ElementId mmId in allIds)
                            {
                                try
                                {
                                    view.SetElementOverrides(mmId, ogs);
                                    overridesSet++;
                                }
                                catch (Exception elEx)
                                {
                                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: skipped override for element Id={mmId.Value} in view '{view.Name}' - {elEx.Message}");
                                }
                            }

                            // The group element gets the same override once per view, after its
                            // members.
                            if (mmGroupId != null && mmGroupId != ElementId.InvalidElementId)
                            {
                                try   { view.SetElementOverrides(mmGroupId, ogs); overridesSet++; }
                                catch (Exception grpEx)
                                {
                                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: skipped group override for Id={mmGroupId.Value} in view '{view.Name}' - {grpEx.Message}");
                                }
                            }
                        }

                        // The commit happens even when some overrides were skipped; the log line
                        // reports the direct, hosted and total counts.
                        highlightTx.Commit();

                        string groupLog = mmGroupId != null && mmGroupId != ElementId.InvalidElementId
                            ? $" (group Id={mmGroupId.Value})" : "";
                        Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: applied red highlight to {allIds.Count} MM elements ({mmIds.Count} direct + {hostedIds.Count} hosted) across {invalidViews.Count} views ({overridesSet} overrides set) for '{optionName}'{groupLog}");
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
                // Never let highlight failure kill the conversion — log and continue.
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step6c_HighlightMMElements)}: unexpected error highlighting MM elements for '{optionName}' - {ex.Message}");
            }
        }

        // ── Collect all non-template views where overrides can be applied
        //    (plan views + the {3D} default 3D view). ──
        private static List<View> CollectHighlightTargetViews(Document destDoc)
        {
            // Collects every valid non-template plan view plus at most one 3D view. That 3D view
            // is the one named {3D}, compared case-insensitively, or else the first non-template
            // 3D view found. Elevations, sections and other view types are not included.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(CollectHighlightTargetViews)}");

            List<View> views = new List<View>();

            foreach (ViewPlan vp in new FilteredElementCollector(destDoc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>())
            {
                if (vp != null && vp.IsValidObject && !vp.IsTemplate) views.Add(vp);
            }

            View3D view3d = new FilteredElementCollector(destDoc).OfClass(typeof(View3D)).Cast<View3D>()
                .FirstOrDefault(v => !v.IsTemplate && string.Equals(v.Name, "{3D}", StringComparison.OrdinalIgnoreCase));

            if (view3d == null)
            {
                view3d = new FilteredElementCollector(destDoc).OfClass(typeof(View3D)).Cast<View3D>()
                    .FirstOrDefault(v => !v.IsTemplate);
            }

            if (view3d != null) views.Add(view3d);

            return views;
        }

        // ── Build expanded element Ids including hosted elements (windows, doors, etc.) ──
        private static List<ElementId> ExpandWithHostedElements(Document destDoc, List<ElementId> mmIds, string optionName, out List<ElementId> hostedIds)
        {
            // Returns the MM ids plus the family instances attached to them; an instance is added
            // when its Host or its SuperComponent is already in the set. Matches join the set
            // during the single pass, so a match found earlier can let a later instance match as
            // well. Errors during the scan are logged, and the ids gathered so far are still
            // returned, in HashSet order.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ExpandWithHostedElements)}");

            // Seeding the set with mmIds gives constant-time membership checks and keeps the
            // original ids from being counted as hosted.
            HashSet<ElementId> allIdsSet = new HashSet<ElementId>(mmIds);
            hostedIds = new List<ElementId>();

            try
            {
                List<FamilyInstance> allFamilies = new FilteredElementCollector(destDoc)
                    .OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>().ToList();

                foreach (FamilyInstance fi in allFamilies)
                {
                    if (fi == null || !fi.IsValidObject) continue;

                    Element host = fi.Host;
                    if (host != null && allIdsSet.Contains(host.Id))
                    {
                        // Instances already in the set, such as ones that were MM ids themselves,
                        // are not added to hostedIds again.
                        if (!allIdsSet.Contains(fi.Id))
                        {
                            hostedIds.Add(fi.Id);
                            allIdsSet.Add(fi.Id);
                        }
                        // A host match ends the checks for this instance; SuperComponent is looked
                        // at only when the host is not in the set.
                        continue;
                    }

                    FamilyInstance super = (FamilyInstance)fi.SuperComponent;
                    if (super != null && allIdsSet.Contains(super.Id))
                    {
                        if (!allIdsSet.Contains(fi.Id))
                        {
                            hostedIds.Add(fi.Id);
                            allIdsSet.Add(fi.Id);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.ExpandWithHostedElements: error collecting hosted elements - {ex.Message}");
            }

            if (hostedIds.Count > 0)
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ExpandWithHostedElements)}: found {hostedIds.Count} hosted elements (windows, doors, etc.) on MM hosts for '{optionName}'");

            return allIdsSet.ToList();
        }

        // ── Step 6d: Delete converted design options and related elements ──

        private static List<string> DeleteConvertedDesignOptions(Document destDoc, List<ElementId> convertedOptionIds)
        {
            // Deletes converted design options from the master. All design options are grouped by
            // set. A set whose every option was converted is deleted as a whole. Otherwise only
            // its converted non-primary options are deleted, and a converted primary option is
            // kept with a message. For example, with options A (primary), B and C, converting A
            // and B deletes B and keeps A, while converting all three deletes the set. The
            // messages are returned, and the list is empty when nothing needed reporting.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteConvertedDesignOptions)}");

            List<string> cleanupErrors = new List<string>();

            // When nothing was collected, no collector or transaction runs and an empty list comes
            // back.
            if (convertedOptionIds == null || convertedOptionIds.Count == 0)
            {
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteConvertedDesignOptions)}: No converted design options to delete");
                return cleanupErrors;
            }

            HashSet<ElementId> convertedOptionIdSet = new HashSet<ElementId>(convertedOptionIds);

            // ── 1. Collect all design options grouped by option set ────────────
            Dictionary<ElementId, List<ElementId>> setToOptions = new Dictionary<ElementId, List<ElementId>>();
            // Every design option in the master is collected, not only the converted ones, so each
            // set's full membership can be compared with what was converted.
            foreach (DesignOption opt in new FilteredElementCollector(destDoc).OfClass(typeof(DesignOption)).Cast<DesignOption>())
            {
                Parameter setIdParam = opt.get_Parameter(BuiltInParameter.OPTION_SET_ID);
                // Options without a readable set id are left out of every set, so they are never
                // deleted here.
                if (setIdParam == null) continue;
                ElementId setId = setIdParam.AsElementId();
                if (setId == ElementId.InvalidElementId) continue;
                if (!setToOptions.ContainsKey(setId))
                    setToOptions[setId] = new List<ElementId>();
                setToOptions[setId].Add(opt.Id);
            }

            // ── 2. Determine which sets to delete and which primary options to keep ────
            List<ElementId> optionsToDelete = new List<ElementId>();
            HashSet<ElementId> setsToDelete = new HashSet<ElementId>();

            foreach (KeyValuePair<ElementId, List<ElementId>> kvp in setToOptions)
            {
                List<ElementId> allOptsInSet = kvp.Value;
                List<ElementId> convertedOptsInSet = allOptsInSet.Where(id => convertedOptionIdSet.Contains(id)).ToList();

                // Sets with no converted option are left alone.
                if (convertedOptsInSet.Count == 0) continue;

                // Such a set goes into setsToDelete, and none of its options is listed separately
                // for deletion.
                if (convertedOptsInSet.Count == allOptsInSet.Count)
                {
                    setsToDelete.Add(kvp.Key);
                }
                else
                {
                    // Partial set: delete converted non-primary options; primary options are kept.
                    foreach (ElementId optId in convertedOptsInSet)
                    {
                        DesignOption opt = destDoc.GetElement(optId) as DesignOption;
                        if (opt == null) continue;

                        // A primary option is never deleted on its own here; the note about
                        // keeping it goes into the error list and appears as a cleanup result row.
                        if (opt.IsPrimary)
                        {
                            cleanupErrors.Add($"Kept converted primary option '{opt.Name}' — Revit does not allow deleting the primary option while other options remain in its set.");
                            continue;
                        }

                        optionsToDelete.Add(optId);
                    }
                }
            }

            // Partial sets whose converted options were all primary can leave both lists empty, in
            // which case no transaction is opened.
            if (optionsToDelete.Count == 0 && setsToDelete.Count == 0)
            {
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteConvertedDesignOptions)}: Nothing to delete after scoping to converted options");
                return cleanupErrors;
            }

            // The element list passed here is empty, so only options and sets are deleted.
            DeleteCollectedDesignOptionData(destDoc, new List<ElementId>(), optionsToDelete, setsToDelete, cleanupErrors);
            return cleanupErrors;
        }

        // ── Delete collected design option data in one transaction ─────────

        private static void DeleteCollectedDesignOptionData(Document destDoc, List<ElementId> elemsToDelete, List<ElementId> optionsToDelete, HashSet<ElementId> setsToDelete, List<string> cleanupErrors)
        {
            // Deletes up to three groups of ids in one transaction: elements, then design options,
            // then option sets. Each Delete sits in its own try, so a failing group adds a message
            // and the next group still runs, and the transaction is committed afterwards. Only an
            // exception outside those inner blocks rolls everything back. Log lines use the label
            // CleanupRemainingDesignOptions.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteCollectedDesignOptionData)}");

            using (Transaction cleanupTx = new Transaction(destDoc, "RDO: Delete remaining Design Options"))
            {
                cleanupTx.Start();
                FailureHandlingOptions fhOpts = cleanupTx.GetFailureHandlingOptions();
                fhOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                fhOpts.SetClearAfterRollback(true);
                cleanupTx.SetFailureHandlingOptions(fhOpts);

                try
                {
                    // The one call in DeleteConvertedDesignOptions passes an empty list, so on
                    // that path this branch does nothing.
                    if (elemsToDelete.Count > 0)
                    {
                        try
                        {
                            destDoc.Delete(elemsToDelete);
                        }
                        catch (Exception ex)
                        {
                            string errMsg = $"Failed to delete {elemsToDelete.Count} elements: {ex.Message}";
                            cleanupErrors.Add(errMsg);
                            Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: {errMsg}");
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
                            string errMsg = $"Failed to delete {optionsToDelete.Count} design options: {ex.Message}";
                            cleanupErrors.Add(errMsg);
                            Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: {errMsg}");
                        }
                    }

                    if (setsToDelete.Count > 0)
                    {
                        try
                        {
                            // Sets are deleted last, after their individual options, within the
                            // same transaction.
                            destDoc.Delete(setsToDelete.ToList());
                        }
                        catch (Exception ex)
                        {
                            string errMsg = $"Failed to delete {setsToDelete.Count} design option sets: {ex.Message}";
                            cleanupErrors.Add(errMsg);
                            Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: {errMsg}");
                        }
                    }

                    // The commit runs even after inner deletion errors, so any group that was
                    // deleted stays deleted.
                    cleanupTx.Commit();

                    if (cleanupErrors.Count > 0)
                    {
                        string errSummary = string.Join(Environment.NewLine, cleanupErrors);
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: Cleanup completed with errors:{Environment.NewLine}{errSummary}");
                    }
                    else
                    {
                        Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: Deleted {elemsToDelete.Count} elements, {optionsToDelete.Count} design options, and {setsToDelete.Count} design option sets");
                    }
                }
                catch (Exception ex)
                {
                    // A rollback here undoes all three groups, and the message is added so the
                    // caller still gets a cleanup row.
                    cleanupTx.RollBack();
                    string rollbackMsg = $"Transaction failed - {ex.Message}";
                    cleanupErrors.Add(rollbackMsg);
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.CleanupRemainingDesignOptions: {rollbackMsg}");
                }
            }
        }

        private void Step7_SaveMaster(Document destDoc, string masterPath)
        {
            // Saves the master to masterPath, overwriting any file there and saving as central
            // when the document is workshared. A failure is logged and rethrown, so Run's catch
            // shows the error and returns Failed without registering or publishing the master.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7_SaveMaster)}");

            try
            {
                SaveAsOptions saveOpts = new SaveAsOptions();
                saveOpts.OverwriteExistingFile = true;
                if (destDoc.IsWorkshared)
                {
                    WorksharingSaveAsOptions wsOpts = new WorksharingSaveAsOptions();
                    wsOpts.SaveAsCentral = true;
                    saveOpts.SetWorksharingOptions(wsOpts);
                }
                destDoc.SaveAs(masterPath, saveOpts);
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7_SaveMaster)}: Master saved locally to {masterPath}");
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7_SaveMaster)}: Could not save master - {ex.Message}");
                throw;
            }
        }

        private void Step7c_RegisterMasterProjectFile(Document destDoc)
        {
            // Adds the master to the project file list in the garberen.xml resolved for destDoc,
            // unless a file with the same name is already listed (compared case-insensitively).
            // The name is the document title for a cloud model, the central model's file name
            // without extension for a workshared model, and otherwise the local file name without
            // extension. A cloud master also records its project, folder, project GUID and model
            // GUID. All failures are logged and swallowed.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7c_RegisterMasterProjectFile)}");

            try
            {
                // ── Resolve the garberen.xml path ──
                string garberenxml = GarbeRenDefaults.GetGarbeRenXML(destDoc);
                if (string.IsNullOrEmpty(garberenxml))
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7c_RegisterMasterProjectFile)}: could not resolve garberen.xml path; skipping project file registration.");
                    return;
                }

                // ── Build project file name ─────────
                string projectFileName;
                if (destDoc.IsModelInCloud)
                    projectFileName = destDoc.Title;
                else if (destDoc.IsWorkshared)
                {
                    // The central ModelPath is converted to a user-visible path so its file name
                    // can be taken.
                    string central = ModelPathUtils.ConvertModelPathToUserVisiblePath(destDoc.GetWorksharingCentralModelPath());
                    projectFileName = Path.GetFileNameWithoutExtension(central);
                }
                else
                {
                    projectFileName = Path.GetFileNameWithoutExtension(destDoc.PathName);
                }

                // ── Skip if already registered ────────────────────────────────
                List<GarbeRen.Common.Models.RevitProjectFile> existing = GarbeRen.Common.GarbeRenXml.GetRevitProjectFiles(garberenxml);
                if (existing != null && existing.Any(f => string.Equals(f.FileName, projectFileName, StringComparison.OrdinalIgnoreCase)))
                {
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7c_RegisterMasterProjectFile)}: project file '{projectFileName}' already registered in garberen.xml.");
                    return;
                }

                // ── Register ──
                GarbeRen.Common.Models.RevitProjectFile newFile = destDoc.IsModelInCloud
                    ? new GarbeRen.Common.Models.RevitProjectFile("", projectFileName, "", "", false,
                        Guid.NewGuid().ToString(),
                        destDoc.GetProjectId(),
                        destDoc.GetCloudFolderId(false),
                        destDoc.GetCloudModelPath().GetProjectGUID().ToString(),
                        destDoc.GetCloudModelPath().GetModelGUID().ToString())
                    : new GarbeRen.Common.Models.RevitProjectFile("", projectFileName, "", "", false,
                        Guid.NewGuid().ToString());

                // A fresh Guid string is generated for each new entry written through
                // SettingTools.
                SettingTools.AddProjectFile(garberenxml, newFile);

                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7c_RegisterMasterProjectFile)}: registered master '{projectFileName}' as a project file in garberen.xml (cloud={destDoc.IsModelInCloud}).");
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7c_RegisterMasterProjectFile)}: could not register master project file - {ex.Message}");
            }
        }

        private void Step7b_PublishToCloud(Document destDoc, string masterPath, APSFolder masterCloudFolder)
        {
            // Uploads the saved master file to the chosen cloud folder, showing a one-step
            // progress window. The local master document is closed first without saving, so the
            // caller must not use destDoc afterwards. After a successful upload, the garberen.xml
            // beside the master is uploaded too, and a failure there is only logged. A failure
            // uploading the model shows a warning that it was saved locally but not published. The
            // uploaded cloud document is closed in finally.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}");

            RdoProgressWindow pubWindow = new RdoProgressWindow(1);
            WindowInteropHelper pubHelper = new WindowInteropHelper(pubWindow);
            pubHelper.Owner = _uiapp.MainWindowHandle;
            pubWindow.Show();
            pubWindow.SetOption($"Publishing master to ACC: {Path.GetFileNameWithoutExtension(masterPath)}", 1);
            pubWindow.SetStep("Uploading to ACC…", 0);

            Document uploadedCloudDoc = null;
            try
            {
                // Close the local master before uploading it to the cloud.
                try
                {
                    // A close failure is logged, and the upload is still attempted from the file
                    // on disk.
                    destDoc.Close(false);
                }
                catch (Exception closeLocalExPub)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}: Could not close detached master before cloud upload - {closeLocalExPub.Message}");
                }

                // The upload reads the master from masterPath on disk, which Step7_SaveMaster
                // wrote just before this call.
                uploadedCloudDoc = SolveTools.SaveAsCloudModel(
                    new FileInfo(masterPath),
                    masterCloudFolder.HubId,
                    masterCloudFolder.ProjectId,
                    masterCloudFolder.Id,
                    _uiapp);

                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}: Master published to ACC successfully.");
                pubWindow.CompleteOption(1);

                // Upload updated garberen.xml to cloud so it stays in sync with the master.
                try
                {
                    UploadGarberenXmlToCloud(masterPath, masterCloudFolder);
                }
                catch (Exception xmlUploadEx)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}: Could not upload garberen.xml to ACC - {xmlUploadEx.Message}");
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}: Could not publish master to ACC - {ex.Message}");
                MessageBox.Show(
                    $"The master was saved locally but could not be published to ACC:{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                    "GarbeRen - RDO Converter",
                    MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            finally
            {
                pubWindow.CloseWindow();
                // Only a document returned by a successful upload is closed, and it is closed
                // without saving.
                if (uploadedCloudDoc != null)
                {
                    try   { uploadedCloudDoc.Close(false); }
                    catch (Exception closeEx)
                    {
                        Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step7b_PublishToCloud)}: Could not close cloud document during upload cleanup - {closeEx.Message}");
                    }
                }
            }
        }

        private void UploadGarberenXmlToCloud(string masterPath, APSFolder masterCloudFolder)
        {
            // Uploads the garberen.xml found in the master's folder to the cloud folder. A missing
            // file is logged and skipped without error. A false return from UploadItem, and any
            // other error, is logged and rethrown, so the caller decides what to do.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(UploadGarberenXmlToCloud)}");

            string masterFolder   = Path.GetDirectoryName(masterPath);
            string localXmlPath   = Path.Combine(masterFolder, "garberen.xml");

            if (!File.Exists(localXmlPath))
            {
                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(UploadGarberenXmlToCloud)}: garberen.xml not found at {localXmlPath}; skipping upload.");
                return;
            }

            try
            {
                APSProject project = APSTools.GetAPSProject(masterCloudFolder.HubId, masterCloudFolder.ProjectId);
                // The project counts as BIM 360 when its Type contains bim360 in any letter case;
                // a null project counts as not BIM 360.
                bool isBim360 = project != null && project.Type.ToLower().Contains("bim360");
                bool uploaded = APSTools.UploadItem(
                    masterCloudFolder.ProjectId,
                    masterCloudFolder.Id,
                    localXmlPath,
                    isBim360);

                if (uploaded)
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(UploadGarberenXmlToCloud)}: garberen.xml uploaded to ACC successfully.");
                else
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(UploadGarberenXmlToCloud)}: Failed to upload garberen.xml to ACC.");
                    throw new Exception("Failed to upload garberen.xml to ACC");
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(UploadGarberenXmlToCloud)}: Error uploading garberen.xml - {ex.Message}");
                throw;
            }
        }

        private List<RdoAppendColumnInfo> ScanMasterColumnsFromPath(string masterPath)
        {
            // Returns the master's columns for append mode, or null when there are none or
            // anything fails. An already-open non-family document with the same path (compared
            // case-insensitively) is reused and left open. Otherwise the file is opened here and
            // closed again without saving in finally.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumnsFromPath)}");

            Document    masterDoc       = null;
            bool        ownedByThisMethod = false;

            try
            {
                foreach (Document doc in _uiapp.Application.Documents)
                {
                    if (doc == null || doc.IsFamilyDocument) continue;
                    if (!string.Equals(doc.PathName, masterPath, StringComparison.OrdinalIgnoreCase)) continue;
                    masterDoc = doc;
                    break;
                }

                if (masterDoc == null)
                {
                    ModelPath        modelPath   = ModelPathUtils.ConvertUserVisiblePathToModelPath(masterPath);
                    OpenOptions      openOptions = new OpenOptions();
                    // The temporary copy is opened detached with worksets preserved, the same way
                    // Step4_OpenMaster opens the master.
                    openOptions.DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets;
                    masterDoc = _uiapp.Application.OpenDocumentFile(modelPath, openOptions);
                    ownedByThisMethod = true;
                }

                if (masterDoc == null) return null;

                List<RdoAppendColumnInfo> result = ScanMasterColumns(masterDoc);
                // An empty list is turned into null, so callers only need a null check.
                return result.Count > 0 ? result : null;
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumnsFromPath)}: failed - {ex.Message}");
                return null;
            }
            finally
            {
                if (ownedByThisMethod && masterDoc != null)
                {
                    try { masterDoc.Close(false); }
                    catch (Exception ex)
                    {
                        Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumnsFromPath)}: could not close temp document - {ex.Message}");
                    }
                }
            }
        }

        // Scan existing scope boxes in the master and group them into columns by X coordinate.

        private List<RdoAppendColumnInfo> ScanMasterColumns(Document destDoc)
        {
            // Reads the master's scope boxes and groups them into vertical columns by X centre.
            // Each box gets its centre and a rule code, taken from the Rule field of the first
            // Conditions entity in the scope-box schema when present, or else from the box name. A
            // box joins the first cluster whose first member's X centre is within 1 ft, or starts
            // a new cluster. Clusters are then sorted by their first member's X.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumns)}");

            List<RdoAppendColumnInfo> columns = new List<RdoAppendColumnInfo>();

            List<Element> scopeBoxes = new FilteredElementCollector(destDoc)
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .WhereElementIsNotElementType()
                .ToList();

            if (scopeBoxes.Count == 0) return columns;

            // Build a (element, xCentre, yCentre, ruleCode) tuple list
            List<(Element elem, double x, double y, string ruleCode)> sbWithMeta = new List<(Element, double, double, string)>();
            // The scope-box schema is fetched once and reused for every box.
            SchemaDto seoSchema = SchemaProvider.ScopeBoxOptionSchema();
            foreach (Element sb in scopeBoxes)
            {
                BoundingBoxXYZ bb = sb.get_BoundingBox(null);
                // Boxes without a bounding box are left out of every column.
                if (bb == null) continue;
                double xC = (bb.Min.X + bb.Max.X) / 2.0;
                double yC = (bb.Min.Y + bb.Max.Y) / 2.0;

                // Read the authoritative Rule code from the extensible-storage entity,
                // falling back to the element name (which may lack the code prefix).
                string ruleCode = sb.Name;
                try
                {
                    IElementDao dao     = ElementDaoFactory.Create(sb);
                    IEntityDao  seoEntl = dao.GetEntity(seoSchema);
                    // The storage read is best effort: a missing entity or an empty Rule leaves
                    // the element name in place, and an exception is logged without dropping the
                    // box.
                    if (seoEntl.IsValid())
                    {
                        IList<Entity> condEntities = seoEntl.Get<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("Conditions");
                        if (condEntities != null && condEntities.Count > 0)
                        {
                            Entity first = condEntities[0];
                            if (first != null && first.IsValid())
                            {
                                string codeFromEdo = first.Get<string>("Rule");
                                if (!string.IsNullOrEmpty(codeFromEdo))
                                    ruleCode = codeFromEdo;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ScanMasterColumns)}: Could not read Rule code from scope box '{sb.Name}' - using element name as fallback - {ex.Message}");
                }

                sbWithMeta.Add((sb, xC, yC, ruleCode));
            }

            // Cluster scope boxes by X — within 1 ft is the same column
            List<List<(Element elem, double x, double y, string ruleCode)>> clusters = new List<List<(Element, double, double, string)>>();
            foreach ((Element elem, double xC, double yC, string ruleCode) item in sbWithMeta)
            {
                bool foundCluster = false;
                foreach (List<(Element elem, double x, double y, string ruleCode)> cluster in clusters)
                {
                    // Only the cluster's first member is compared, so the 1 ft tolerance is
                    // measured from that member. For example, centres at 100.0, 100.8 and 101.6
                    // give a cluster {100.0, 100.8} and a new cluster at 101.6.
                    if (Math.Abs(cluster[0].x - item.xC) < 1.0)
                    {
                        cluster.Add(item);
                        foundCluster = true;
                        break;
                    }
                }
                if (!foundCluster)
                    clusters.Add(new List<(Element, double, double, string)> { item });
            }

            // Sort clusters left to right
            clusters.Sort((a, b) => a[0].x.CompareTo(b[0].x));

            int colIndex = 0;
            foreach (List<(Element elem, double x, double y, string ruleCode)> cluster in clusters)
            {
                colIndex++;
                RdoAppendColumnInfo info = new RdoAppendColumnInfo();
                // XCentre is the mean of the members' centres, so it can differ slightly from the
                // first member's X used for clustering and sorting.
                info.XCentre = cluster.Average(g => g.x);
                // RowCount starts as the number of existing boxes, and ComputeOptionPlacement uses
                // it as the next free row index.
                info.RowCount = cluster.Count;
                info.RuleCodes = cluster.Select(g => g.ruleCode).ToList();

                // Compute OptionGapFt from actual row spacing in scope boxes
                if (cluster.Count >= 2)
                {
                    // The gap is the vertical distance between the two highest box centres minus
                    // the top box's height. For example, centres at Y 100 and 40 ft with a 50 ft
                    // tall box give 60 - 50 = 10 ft. A negative result is clamped to 0.
                    List<(Element elem, double x, double y, string ruleCode)> rowsSortedByY =
                        cluster.OrderByDescending(g => g.y).ToList();
                    BoundingBoxXYZ bb0 = rowsSortedByY[0].elem.get_BoundingBox(null);
                    double yHeight = bb0 != null ? Math.Abs(bb0.Max.Y - bb0.Min.Y) : 0;
                    double ySpacing = Math.Abs(rowsSortedByY[0].y - rowsSortedByY[1].y);
                    info.OptionGapFt = Math.Max(0, ySpacing - yHeight);
                }
                else
                {
                    info.OptionGapFt = 10.0; // default
                }

                // The label uses the shared leading segments of the rule codes, or Column n by
                // left-to-right position. It adds the row count, with a plural s unless the count
                // is exactly one.
                string prefix = ExtractCommonPrefix(info.RuleCodes);
                if (string.IsNullOrEmpty(prefix)) prefix = $"Column {colIndex}";
                info.DisplayLabel = $"{prefix} ({info.RowCount} option{(info.RowCount != 1 ? "s" : "")})";
                columns.Add(info);
            }

            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.ScanMasterColumns: {columns.Count} column(s) found: " +
                string.Join(", ", columns.Select(c => c.DisplayLabel)));

            return columns;
        }

        private static string ExtractCommonPrefix(List<string> codes)
        {
            // Returns the leading underscore-separated segments that all codes share, compared
            // case-insensitively and joined with underscores using the first code's spelling. For
            // example, F1_A_X and f1_a_Y give F1_A, while F1_A and G2_A give an empty string. A
            // single code is returned whole, and a null or empty list gives an empty string.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ExtractCommonPrefix)}");

            if (codes == null || codes.Count == 0) return string.Empty;
            if (codes.Count == 1)                  return codes[0];

            // Split each code on underscore, then find leading parts all codes share
            List<string[]> parts = codes.Select(c => c.Split('_')).ToList();
            int minParts = parts.Min(p => p.Length);

            List<string> common = new List<string>();
            for (int i = 0; i < minParts; i++)
            {
                string candidate = parts[0][i];
                if (parts.All(p => string.Equals(p[i], candidate, StringComparison.OrdinalIgnoreCase)))
                    common.Add(candidate);
                else
                    break;
            }

            return string.Join("_", common);
        }

        private Result Step4_OpenMaster(
            string masterPath,
            List<RdoSourceWorkItem> sourceWorkItems,
            ref Document destDoc,
            ref bool isNewMaster)
        {
            // Opens the master into destDoc, first creating it when masterPath does not exist. A
            // new master is a file copy of the first work item's source, made after ensuring that
            // source has a default Solve View. Without one, the user is told, sources marked
            // NeedsClose are closed and Cancelled is returned. Any document already open at
            // masterPath is then closed without saving, and the file is reopened and activated.
            // isNewMaster is set first, so it stays true even if creation fails.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}");

            isNewMaster = !File.Exists(masterPath);

            if (isNewMaster)
            {
                // The first work item is the seed, the same item the conversion loop treats as the
                // facade source.
                string seedPath = sourceWorkItems[0].SrcPath;
                Document seedDoc = sourceWorkItems[0].SrcDoc;

                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Creating new master at {masterPath} (seed: {Path.GetFileName(seedPath)})");

                bool hasSolveView = GarbeRen.Revit.Helpers.SolveViewHelper.EnsureDefaultSolveViewExists(seedDoc);
                if (!hasSolveView)
                {
                    MessageBox.Show(
                        "Could not create a default Solve View in the source file." + Environment.NewLine +
                        "Please open the source file, go to GarbeRen Settings, set up a Solve View, then re-run the RDO Converter.",
                        "GarbeRen — RDO Converter",
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                    foreach (RdoSourceWorkItem item in sourceWorkItems)
                    {
                        if (item.NeedsClose)
                        {
                            try   { item.SrcDoc.Close(false); }
                            catch (Exception closeEx)
                            {
                                Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Could not close source document during cleanup — {closeEx.Message}");
                            }
                        }
                    }
                    return Result.Cancelled;
                }

                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Seed doc has Solve View — master will inherit it via File.Copy");

                try
                {
                    // ── Save seed doc as local file first ──────────────────
                    // If the seed is a cloud model (seedPath doesn't exist locally),
                    // save it as a temporary local file first. This file will be used
                    // for the file copy into the master path.
                    if (string.IsNullOrEmpty(seedPath) || !File.Exists(seedPath))
                    {
                        Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Seed is a cloud model — saving to temporary local file first");
                        // A random file name in the temp folder keeps the temporary seed copy from
                        // colliding with other files there.
                        string tempSeedPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName() + ".rvt");
                        // A workshared seed is saved and its local cache file, located through
                        // ProjectTools, is copied to the temp path. A non-workshared seed is
                        // written straight to the temp path with SaveAs.
                        if (seedDoc.IsWorkshared)
                        {
                            seedDoc.Save();
                            string cachePath = ProjectTools.GetLocalCacheFile(_uiapp.Application);
                            if (!string.IsNullOrEmpty(cachePath))
                            {
                                System.IO.File.Copy(cachePath, tempSeedPath, true);
                                seedPath = tempSeedPath;
                            }
                        }
                        else
                        {
                            seedDoc.SaveAs(tempSeedPath);
                            seedPath = tempSeedPath;
                        }
                        Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Cloud seed saved to temporary location: {tempSeedPath}");
                    }

                    // The target folder is created when missing; CreateDirectory does nothing when
                    // it already exists.
                    string masterDir = Path.GetDirectoryName(masterPath);
                    if (!string.IsNullOrEmpty(masterDir))
                        Directory.CreateDirectory(masterDir);

                    // overwrite is false, so an existing file at masterPath makes Copy throw, and
                    // the step returns Failed instead of replacing that file.
                    File.Copy(seedPath, masterPath, overwrite: false);
                }
                catch (Exception ex)
                {
                    MessageBox.Show($"Could not create the master file:{Environment.NewLine}{ex.Message}",
                        "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Error);
                    return Result.Failed;
                }
            }

            // Close any stale copy of master already open in Revit
            foreach (Document doc in _uiapp.Application.Documents)
            {
                if (doc == null || doc.IsFamilyDocument) continue;
                if (!string.Equals(doc.PathName, masterPath, StringComparison.OrdinalIgnoreCase)) continue;
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Closing stale master document before reopening");
                try   { doc.Close(false); }
                catch (Exception closeEx)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Could not close stale master — {closeEx.Message}");
                }
                // Only the first open document with that path is closed.
                break;
            }

            try
            {
                ModelPath    masterModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(masterPath);
                OpenOptions  openOpts        = new OpenOptions();
                // The master is opened detached from central with worksets preserved, even when it
                // was just copied from a workshared seed.
                openOpts.DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets;
                // destDoc is taken from the UIDocument returned by OpenAndActivateDocument, which
                // also makes the master the active document.
                UIDocument   masterUIDoc     = _uiapp.OpenAndActivateDocument(masterModelPath, openOpts, false);
                destDoc = masterUIDoc.Document;

                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step4_OpenMaster)}: Master document opened: {destDoc.PathName}");
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Could not open the master document:{Environment.NewLine}{ex.Message}",
                    "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Error);
                return Result.Failed;
            }
        }

        // ── Step 5: Compute travelling masterOriginX from existing scope boxes in destDoc ──

        private double Step5_ComputeOriginX(Document destDoc, bool isNewMaster, double fileGapFt)
        {
            // Returns the X where the first new option should go in an existing master: the
            // largest scope box Max.X plus the file gap, with 300 ft used when the gap is negative
            // or NaN. For example, a max X of 2400 ft with a 200 ft gap gives 2600 ft. NaN is
            // returned for a new master, for a master without scope boxes or bounding boxes, and
            // for a gap of exactly 0.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5_ComputeOriginX)}");

            if (isNewMaster) return double.NaN; // new master: no existing origin

            List<Element> scopeBoxes = new FilteredElementCollector(destDoc)
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .WhereElementIsNotElementType()
                .ToList();
            if (scopeBoxes.Count == 0) return double.NaN;

            // Append mode (fileGap == 0): keep masterOriginX as NaN.
            if (fileGapFt == 0.0)
            {
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5_ComputeOriginX)}: Append mode (fileGap=0) — reusing default RdoOriginX; {scopeBoxes.Count} existing scope box(es)");
                return double.NaN;
            }

            double maxX = double.MinValue;
            foreach (Element sb in scopeBoxes)
            {
                BoundingBoxXYZ bb = sb.get_BoundingBox(null);
                if (bb != null && bb.Max.X > maxX) maxX = bb.Max.X;
            }

            if (maxX > double.MinValue)
            {
                double gap    = fileGapFt > 0 ? fileGapFt : 300.0;
                double newOriginX  = maxX + gap;
                Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5_ComputeOriginX)}: Existing master max X = {maxX:F1} ft → first new origin X = {newOriginX:F1} ft (gap={gap:F1})");
                return newOriginX;
            }
            return double.NaN;
        }

        /// <summary>
        /// Clusters scope boxes into columns with the same 1 ft rule as ScanMasterColumns but keeps
        /// only X centres. It returns the box count of the largest column, or 0 when there are no
        /// boxes.
        /// </summary>
        private int CountExistingScopeBoxes(Document destDoc)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(CountExistingScopeBoxes)}");

            List<Element> scopeBoxes = new FilteredElementCollector(destDoc)
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .WhereElementIsNotElementType()
                .ToList();
            if (scopeBoxes.Count == 0) return 0;

            // Group scope boxes into columns by centroid X (same 1 ft clustering as
            // ScanMasterColumns) and return the maximum column size.
            List<List<double>> colBuckets = new List<List<double>>();
            foreach (Element sb in scopeBoxes)
            {
                BoundingBoxXYZ bb = sb.get_BoundingBox(null);
                if (bb == null) continue;
                double xC = (bb.Min.X + bb.Max.X) / 2.0;
                bool foundBucket = false;
                foreach (List<double> bucket in colBuckets)
                {
                    if (Math.Abs(bucket[0] - xC) < 1.0)
                    {
                        bucket.Add(xC);
                        foundBucket = true;
                        break;
                    }
                }
                if (!foundBucket)
                {
                    colBuckets.Add(new List<double> { xC });
                }
            }

            int maxCol = 0;
            foreach (List<double> bucket in colBuckets)
            {
                if (bucket.Count > maxCol) maxCol = bucket.Count;
            }

            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(CountExistingScopeBoxes)}: {scopeBoxes.Count} total scope boxes across {colBuckets.Count} column(s), max per column = {maxCol}");
            return maxCol;
        }

        // ── Step 5b: Consolidate inherited F0x_ seed views into view-per-option ──

        private Dictionary<string, ElementId> Step5b_ConsolidateSeedViews(Document destDoc, bool isNewMaster)
        {
            // Runs the master-side view clean-up in one transaction with warnings suppressed. A
            // new master first has its prefixed seed views consolidated, which fills the returned
            // map. Each run then clears option visibility on elevations and sections and deletes
            // option-specific plan views. Any exception rolls back the whole transaction and is
            // only logged. The map is returned either way, and it is empty for an existing master.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5b_ConsolidateSeedViews)}");

            Dictionary<string, ElementId> renamedViewMap = new Dictionary<string, ElementId>(StringComparer.OrdinalIgnoreCase);

            // Any failure here is non-fatal (conversion can still proceed).
            using (Transaction consolidateTx = new Transaction(destDoc, "RDO: Consolidate F0x_ views in master"))
            {
                FailureHandlingOptions fhOpts = consolidateTx.GetFailureHandlingOptions();
                fhOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                consolidateTx.SetFailureHandlingOptions(fhOpts);
                consolidateTx.Start();
                try
                {
                    int renamedCount = 0;
                    int deletedCount = 0;
                    int dependentsDeleted = 0;
                    if (isNewMaster)
                    {
                        ConsolidateFacadeSeedViews(destDoc, renamedViewMap, out renamedCount, out deletedCount, out dependentsDeleted);
                    }

                    // Consolidation runs first and clears option visibility on the views it
                    // renames, so when DeleteDesignOptionViews checks those now-unprefixed views,
                    // they no longer qualify for deletion.
                    int elevCleared = ClearElevationOptionVisibility(destDoc);
                    int doViewsDeleted = DeleteDesignOptionViews(destDoc);

                    consolidateTx.Commit();
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5b_ConsolidateSeedViews)}: complete — {renamedCount} views renamed, {deletedCount} seed views deleted, {doViewsDeleted} DO views deleted, {dependentsDeleted} dependent views deleted, {elevCleared} elev/section views cleared (isNewMaster={isNewMaster})");
                }
                catch (Exception ex)
                {
                    consolidateTx.RollBack();
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Step5b_ConsolidateSeedViews)}: view consolidation failed — {ex.Message}");
                }
            }

            return renamedViewMap;
        }

        // ── Renames option-1 prefixed views to their bare name and deletes the other prefixed seed views. ──

        private static void ConsolidateFacadeSeedViews(Document destDoc, Dictionary<string, ElementId> renamedViewMap, out int renamedCount, out int deletedCount, out int dependentsDeleted)
        {
            // Works on names shaped as a letter, digits, an underscore or hyphen, then the rest,
            // for example F1_Level 1. The option-1 view is renamed to the rest of the name, after
            // any unprefixed view already using that name is deleted. Every other prefixed view is
            // deleted. Views of all types with a non-empty name are considered. Renamed views lose
            // their dependent views and their option visibility, and are recorded in
            // renamedViewMap under the normalised new name.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}");

            renamedCount = 0;
            deletedCount = 0;
            dependentsDeleted = 0;

            System.Text.RegularExpressions.Regex prefixRx =
                new System.Text.RegularExpressions.Regex(
                    @"^[A-Z](\d+)[_\-](.+)$",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            List<View> allPlanViews = new FilteredElementCollector(destDoc)
                .OfClass(typeof(View))
                .Cast<View>()
                .Where(v => v != null && v.IsValidObject && !v.IsTemplate && !string.IsNullOrEmpty(v.Name))
                .ToList();

            // Unprefixed names are indexed case-insensitively, and the first view seen with a name
            // wins when names repeat.
            Dictionary<string, ElementId> bareViewsByCore = new Dictionary<string, ElementId>(StringComparer.OrdinalIgnoreCase);
            foreach (View v in allPlanViews)
            {
                if (!prefixRx.IsMatch(v.Name))
                    if (!bareViewsByCore.ContainsKey(v.Name))
                        bareViewsByCore[v.Name] = v.Id;
            }

            List<(ElementId viewId, string coreName)> toRename = new List<(ElementId, string)>();
            List<ElementId> seedViewIds = new List<ElementId>();

            foreach (View v in allPlanViews)
            {
                System.Text.RegularExpressions.Match m = prefixRx.Match(v.Name);
                if (!m.Success) continue;

                // Group 1 is the digit run, so F01_ and F1_ both parse to option index 1.
                int    optIdx   = int.Parse(m.Groups[1].Value);
                string coreName = m.Groups[2].Value;

                if (optIdx == 1)
                {
                    // A bare view with the target name is queued for deletion alongside the seed
                    // views, freeing the name for the rename.
                    ElementId bareId = null;
                    if (bareViewsByCore.TryGetValue(coreName, out bareId))
                    {
                        seedViewIds.Add(bareId);
                        Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Queuing delete of conflicting bare view id={bareId.Value} to allow rename of '{v.Name}' → '{coreName}'");
                    }
                    toRename.Add((v.Id, coreName));
                }
                else
                {
                    seedViewIds.Add(v.Id);
                }
            }

            // All deletions run before any rename, so names held by deleted views are free when
            // renaming starts.
            foreach (ElementId seedId in seedViewIds)
            {
                try
                {
                    Element seedEl = destDoc.GetElement(seedId);
                    // Ids can repeat, for example when F1_X and F01_X both queue the same bare
                    // view X, so a queued element may already be gone and is then skipped.
                    if (seedEl == null) continue;
                    string seedName = seedEl.Name;
                    destDoc.Delete(seedId);
                    deletedCount++;
                    Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Deleted seed view '{seedName}'");
                }
                catch (Exception delEx)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Could not delete seed view {seedId.Value} — {delEx.Message}");
                }
            }

            foreach ((ElementId viewId, string coreName) in toRename)
            {
                try
                {
                    View v = destDoc.GetElement(viewId) as View;
                    if (v == null || !v.IsValidObject) continue;
                    string oldName = v.Name;

                    ICollection<ElementId> dependentIds = null;
                    try
                    {
                        // Dependent views are deleted before the rename; each deletion is tried on
                        // its own, and failures are only logged.
                        dependentIds = v.GetDependentViewIds();
                        foreach (ElementId depId in dependentIds)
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

                    // A rename that fails, for example a second option-1 view whose core name an
                    // earlier rename already took, is caught by the outer catch, and that view
                    // keeps its old name.
                    v.Name = coreName;
                    renamedCount++;
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Renamed view '{oldName}' → '{coreName}'");

                    // The first view renamed to a given normalised name is the one recorded; later
                    // views with the same normalised name are not mapped.
                    string normCore = RdoNamingService.NormaliseViewName(coreName);
                    if (!renamedViewMap.ContainsKey(normCore))
                    {
                        renamedViewMap[normCore] = v.Id;
                        Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: renamedViewMap['{normCore}'] = id={v.Id.Value}");
                    }

                    // Clear VIEWER_OPTION_VISIBILITY so this view is not cascade-deleted
                    // when a Design Option is removed.
                    try
                    {
                        Parameter optVisParam = v.get_Parameter(BuiltInParameter.VIEWER_OPTION_VISIBILITY);
                        if (optVisParam != null && !optVisParam.IsReadOnly)
                        {
                            optVisParam.Set(ElementId.InvalidElementId);
                            Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Cleared VIEWER_OPTION_VISIBILITY on renamed view '{coreName}'");
                        }
                    }
                    catch (Exception visEx)
                    {
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Could not clear VIEWER_OPTION_VISIBILITY on '{coreName}' — {visEx.Message}");
                    }
                }
                catch (Exception renEx)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: Could not rename view id={viewId.Value} → '{coreName}' — {renEx.Message}");
                }
            }

            Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(ConsolidateFacadeSeedViews)}: {renamedCount} renamed, {dependentsDeleted} dependent views deleted, {deletedCount} seed views deleted");
        }

        private static int ClearElevationOptionVisibility(Document destDoc)
        {
            // Sets VIEWER_OPTION_VISIBILITY to InvalidElementId on every non-template elevation
            // and section view where it holds a value and is writable, and returns how many views
            // were changed. Per-view failures are logged and skipped.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ClearElevationOptionVisibility)}");

            int cleared = 0;

            foreach (View v in new FilteredElementCollector(destDoc).OfClass(typeof(View)).Cast<View>().ToList())
            {
                if (v == null || !v.IsValidObject || v.IsTemplate) continue;
                if (v.ViewType != ViewType.Elevation && v.ViewType != ViewType.Section) continue;

                try
                {
                    Parameter param = v.get_Parameter(BuiltInParameter.VIEWER_OPTION_VISIBILITY);
                    if (param != null && !param.IsReadOnly)
                    {
                        ElementId currentVal = param.AsElementId();
                        if (currentVal != null && currentVal != ElementId.InvalidElementId)
                        {
                            param.Set(ElementId.InvalidElementId);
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

        private static int DeleteDesignOptionViews(Document destDoc)
        {
            // Deletes non-template plan views whose VIEWER_OPTION_VISIBILITY holds a value, except
            // those whose name starts with a letter, digits and an underscore or hyphen. Other
            // view types are kept. The number of deleted views is returned, and per-view failures
            // are logged.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteDesignOptionViews)}");

            System.Text.RegularExpressions.Regex prefixRx =
                new System.Text.RegularExpressions.Regex(
                    @"^[A-Z]\d+[_\-]",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            int deleted = 0;

            // ToList takes a snapshot of the views before the loop, so deleting views does not
            // disturb the enumeration.
            foreach (View v in new FilteredElementCollector(destDoc).OfClass(typeof(View)).Cast<View>().ToList())
            {
                if (v == null || !v.IsValidObject || v.IsTemplate) continue;

                if (!(v is ViewPlan)) continue;

                // Prefixed views are left untouched here, whatever their option visibility.
                if (prefixRx.IsMatch(v.Name)) continue;

                try
                {
                    Parameter visParam = v.get_Parameter(BuiltInParameter.VIEWER_OPTION_VISIBILITY);
                    if (visParam == null) continue;
                    ElementId val = visParam.AsElementId();
                    if (val == null || val == ElementId.InvalidElementId) continue;
                    string viewName = v.Name;
                    destDoc.Delete(v.Id);
                    deleted++;
                    Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteDesignOptionViews)}: Deleted DO-specific view '{viewName}' (VIEWER_OPTION_VISIBILITY={val.Value})");
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(DeleteDesignOptionViews)}: Could not delete DO-specific view '{v.Name}' — {ex.Message}");
                }
            }

            return deleted;
        }

        /// <summary>
        /// Stores the UIApplication used by the later steps; nothing else is initialised.
        /// </summary>
        internal RdoConverterOrchestrator(UIApplication uiapp)
        {
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(RdoConverterOrchestrator)}");

            _uiapp = uiapp;
        }

        internal Result Run(Document doc)
        {
            // Runs the whole conversion and returns Cancelled, Failed or Succeeded. Steps 1 to 4
            // return early when their result is not Succeeded. Later steps do not stop the run,
            // except Step7_SaveMaster, whose rethrow lands in the catch below. The final result is
            // Failed only when no scope box came from a successful conversion and no result is
            // marked successful, so a run with some failed options still returns Succeeded.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Run)}");

            try
            {
                // ── Step 1: Pick destination master ──────────────────────────
                string activeDocPath = string.Empty;
                string masterPath = string.Empty;
                bool masterSaveToCloud = false;
                APSFolder masterCloudFolder = null;
                Result step1 = Step1_PickMaster(doc, ref activeDocPath, ref masterPath,
                                                 ref masterSaveToCloud, ref masterCloudFolder);
                if (step1 != Result.Succeeded) return step1;

                // ── Step 1.5: Scan existing master columns for append mode ────
                List<RdoAppendColumnInfo> masterColumns = null;
                // Columns are scanned only when the master already exists on disk; otherwise null
                // is passed on to the option pickers.
                if (File.Exists(masterPath))
                    masterColumns = ScanMasterColumnsFromPath(masterPath);

                // ── Step 2: Pick source files ─────────────────────────────────
                List<string>                         sourcePaths    = new List<string>();
                List<RdoCloudSourceItem>             cloudSources   = new List<RdoCloudSourceItem>();
                List<(string, RdoCloudSourceItem)>   sourcesInOrder = new List<(string, RdoCloudSourceItem)>();
                Result step2 = Step2_PickSources(activeDocPath, masterPath,
                                                   ref sourcePaths, ref cloudSources, ref sourcesInOrder);
                if (step2 != Result.Succeeded) return step2;

                // ── Step 3: Collect work items ────────────────────────────────
                List<RdoSourceWorkItem> sourceWorkItems = new List<RdoSourceWorkItem>();
                // Step 3 works from sourcesInOrder; the separate local and cloud lists were used
                // only inside Step 2 to check for an empty selection and a clash with the master
                // path.
                Result step3 = Step3_CollectWorkItems(sourcesInOrder, ref sourceWorkItems, masterColumns);
                if (step3 != Result.Succeeded) return step3;

                // ── Step 4: Open or create master ────────────────────────────
                Document destDoc   = null;
                bool     isNewMaster = false;
                // destDoc and isNewMaster come back through ref parameters.
                Result step4 = Step4_OpenMaster(masterPath, sourceWorkItems, ref destDoc, ref isNewMaster);
                string lspecfile   = Path.Combine(Path.GetDirectoryName(masterPath), "garberen.xml");
                // This runs before the Step 4 result is checked, so garberen.xml is created beside
                // the master path even when creating or opening the master fails. It is also the
                // file Step 6 writes rows into and the file uploaded in Step 7b.
                GarbeRenXml.CreateNewFileIfDontExist(lspecfile);

                if (step4 != Result.Succeeded) return step4;

                // ── Step 5: Determine first new option's origin X ────────────
                double fileGapForOrigin = sourceWorkItems.Count > 0 ? sourceWorkItems[0].FileGapFt : double.NaN;
                // Only the first work item's file gap decides the starting origin; later files
                // advance it with their own gaps inside the loop.
                double masterOriginX    = Step5_ComputeOriginX(destDoc, isNewMaster, fileGapForOrigin);

                // ── Step 5b: Consolidate F0x_ seed views into view-per-option ───
                Dictionary<string, ElementId> renamedViewMap = Step5b_ConsolidateSeedViews(destDoc, isNewMaster);

                // ── Step 6: Conversion loop ───────────────────────────────────
                Element                        lastScopeBox = null;
                List<RdoConvertResult>         convertResults = new List<RdoConvertResult>();

                Step6_ConversionLoop(destDoc, sourceWorkItems, masterOriginX,
                                     ref lastScopeBox, convertResults, renamedViewMap, lspecfile);

                // ── Step 6b: Expand view crop boxes to cover all placed geometry ──
                Step6b_ExpandCropBoxes(destDoc);

                // ── Step 7: Save master ───────────────────────────────────────
                Step7_SaveMaster(destDoc, masterPath);

                // ── Step 7c: Register master in garberen.xml as a project file ──
                Step7c_RegisterMasterProjectFile(destDoc);

                // ── Step 7b: Publish master to cloud (APS/BIM360) ────────────
                if (masterSaveToCloud && masterCloudFolder != null)
                {
                    // Step7c reads properties of destDoc, and Step7b closes destDoc before
                    // uploading, so the registration has to run before publishing.
                    Step7b_PublishToCloud(destDoc, masterPath, masterCloudFolder);
                    // lspecfile is the same garberen.xml path that UploadGarberenXmlToCloud builds
                    // from the master folder; this call uploads it through SettingTools, and a
                    // false return is only logged.
                    bool masterGarberenUploaded = SettingTools.UploadXMLFiles(lspecfile, true, false, false, false,
                        masterCloudFolder.HubId, masterCloudFolder.ProjectId, masterCloudFolder.Id);
                    if (!masterGarberenUploaded)
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Run)}: Failed to upload garberen.xml to cloud.");
                }

                // ── Step 8: Show result dialog (when there are any results) ──
                if (convertResults.Count > 0)
                {
                    // The modal result dialog is shown whenever anything was recorded, including
                    // skipped options and cleanup rows.
                    RdoResultDialog resultDialog = new RdoResultDialog(convertResults);
                    resultDialog.ShowDialog();
                }

                return lastScopeBox == null && !convertResults.Any(r => r.IsSuccess)
                    ? Result.Failed
                    : Result.Succeeded;
            }
            catch (Exception ex)
            {
                // Log a concise summary and the full exception.
                Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(Run)}: Unhandled exception — {ex.Message}");
                Logger.LogError($"{nameof(RdoConverterOrchestrator)}.{nameof(Run)}", ex);
                MessageBox.Show(
                    "An unexpected error occurred during the RDO conversion:" + Environment.NewLine + ex.Message,
                    "GarbeRen — RDO Converter",
                    MessageBoxButton.OK, MessageBoxImage.Error);
                return Result.Failed;
            }
        }

        // ── Step 1: Pick destination master ──────────────────────────────────

        private Result Step1_PickMaster(Document doc,
                                        ref string activeDocPath,
                                        ref string masterPath,
                                        ref bool masterSaveToCloud,
                                        ref APSFolder masterCloudFolder)
        {
            // Works out a suggested master path and lets the user confirm or change it. For a
            // cloud document the suggestion uses My Documents and the title, and activeDocPath
            // stays empty. A local document must already be saved, or the step returns Cancelled.
            // The last master path stored in RdoSettings takes precedence; otherwise, for example,
            // Tower.rvt suggests Tower_Master.rvt in the same folder. The chosen path, cloud flag
            // and folder come back by ref, and the path is saved as the new last master path.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step1_PickMaster)}");

            string dir      = string.Empty;
            string baseName = string.Empty;

            if (doc.IsModelInCloud)
            {
                baseName = Path.GetFileNameWithoutExtension(doc.Title);
                dir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
            }
            else
            {
                if (string.IsNullOrEmpty(doc.PathName))
                {
                    MessageBox.Show(
                        "The active document has not been saved to disk yet." + Environment.NewLine +
                        "Please save the document first, then re-run the converter.",
                        "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return Result.Cancelled;
                }

                activeDocPath = doc.PathName;
                dir = Path.GetDirectoryName(activeDocPath);
                baseName = Path.GetFileNameWithoutExtension(activeDocPath);
            }

            RdoSettings settings = RdoSettings.Load();
            string suggested = !string.IsNullOrEmpty(settings.LastMasterPath)
                ? settings.LastMasterPath
                : Path.Combine(dir, baseName + "_Master.rvt");

            RdoMasterPickerDialog masterPicker = new RdoMasterPickerDialog(suggested);
            WindowInteropHelper masterHelper = new WindowInteropHelper(masterPicker);
            masterHelper.Owner = _uiapp.MainWindowHandle;
            if (!masterPicker.ShowDialog() ?? false) return Result.Cancelled;

            masterPath       = masterPicker.MasterPath;
            masterSaveToCloud= masterPicker.SaveToCloud;
            masterCloudFolder= masterPicker.CloudFolder;

            settings.LastMasterPath = masterPath;
            settings.Save();
            return Result.Succeeded;
        }

        // ── Step 2: Pick source files ─────────────────────────────────────────

        private Result Step2_PickSources(string activeDocPath, string masterPath,
                                          ref List<string> sourcePaths,
                                          ref List<RdoCloudSourceItem> cloudSources,
                                          ref List<(string, RdoCloudSourceItem)> sourcesInOrder)
        {
            // Lists the other open non-family .rvt documents for the source picker, using the
            // central path for workshared ones and leaving out the active document. The step
            // returns Cancelled when the dialog is dismissed, when nothing is selected, or when a
            // local source path equals the master path, compared case-insensitively.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step2_PickSources)}");

            // Enumerate all other open documents so the picker dialog can show a Browse dropdown.
            List<string> openPaths = new List<string>();
            foreach (Document openDoc in _uiapp.Application.Documents)
            {
                if (openDoc.IsFamilyDocument) continue;
                string p = openDoc.IsWorkshared
                    ? ModelPathUtils.ConvertModelPathToUserVisiblePath(openDoc.GetWorksharingCentralModelPath())
                    : openDoc.PathName;
                if (string.IsNullOrEmpty(p)) continue;
                if (string.Equals(p, activeDocPath, StringComparison.OrdinalIgnoreCase)) continue;
                if (!p.EndsWith(".rvt", StringComparison.OrdinalIgnoreCase)) continue;
                openPaths.Add(p);
            }

            RdoSourcePickerDialog picker = new RdoSourcePickerDialog(activeDocPath, openPaths);
            WindowInteropHelper pickHelper = new WindowInteropHelper(picker);
            pickHelper.Owner = _uiapp.MainWindowHandle;
            if (!picker.ShowDialog() ?? false) return Result.Cancelled;

            sourcePaths    = picker.SelectedSourcePaths;
            cloudSources   = picker.SelectedCloudSources;
            sourcesInOrder = picker.SelectedSourcesInOrder;

            if (sourcePaths.Count == 0 && cloudSources.Count == 0) return Result.Cancelled;

            foreach (string srcPath in sourcePaths)
            {
                if (!string.Equals(masterPath, srcPath, StringComparison.OrdinalIgnoreCase)) continue;
                MessageBox.Show(
                    "The master file cannot be the same as a source file:" + Environment.NewLine +
                    masterPath + Environment.NewLine +
                    "Please re-run and choose a different master path (e.g. append _Master to the name).",
                    "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Error);
                return Result.Cancelled;
            }
            return Result.Succeeded;
        }

        // ── Step 3: Collect RdoSourceWorkItem for each selected source ────────

        private Result Step3_CollectWorkItems(List<(string, RdoCloudSourceItem)> sourcesInOrder,
                                               ref List<RdoSourceWorkItem> sourceWorkItems,
                                               List<RdoAppendColumnInfo> masterColumns = null)
        {
            // Turns each chosen source into a work item, in the order the user picked. Openers are
            // queued as closures and invoked one by one, so each file is opened only when its turn
            // comes. A source that fails to open is skipped. One with no design options, a
            // cancelled or empty option picker, or no To planes is skipped after RdoCloseIfNeeded.
            // Files without design options are listed afterwards, and with no work items left the
            // step returns Cancelled.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(Step3_CollectWorkItems)}");

            List<string> skippedFiles = new List<string>();

            List<(string label, Func<(Document, bool)> openDoc)> wantList = new List<(string, Func<(Document, bool)>)>();
            foreach ((string s, RdoCloudSourceItem rdoCloudSourceItem) item in sourcesInOrder)
            {
                if (!string.IsNullOrEmpty(item.s))
                {
                    // The path is copied into a local variable so each closure captures its own
                    // value.
                    string capturedPath = item.s;
                    wantList.Add((Path.GetFileName(capturedPath), () =>
                    {
                        bool wasAlreadyOpen = false;
                        Document openedSrcDoc = RdoConverterHelpers.RdoTryGetOrOpenDocument(_uiapp, capturedPath, ref wasAlreadyOpen);
                        return (openedSrcDoc, wasAlreadyOpen);
                    }));
                }
                else if (item.rdoCloudSourceItem != null)
                {
                    RdoCloudSourceItem capturedItem = item.rdoCloudSourceItem;
                    wantList.Add(($"{capturedItem.DisplayName} [ACC]", () =>
                    {
                        bool wasAlreadyOpen = false;
                        Document openedSrcDoc = RdoConverterHelpers.RdoTryGetOrOpenCloudDocument(_uiapp, capturedItem, ref wasAlreadyOpen);
                        return (openedSrcDoc, wasAlreadyOpen);
                    }));
                }
            }

            foreach ((string sourcePath, Func<(Document, bool)> openWanted) in wantList)
            {
                (Document srcDoc, bool needsClose) = openWanted();
                if (srcDoc == null) continue;

                string srcPath = sourcePath;
                // Options are sorted by name for the picker; the conversion loop later re-sorts
                // them within each set-group.
                List<DesignOption> allDesignOptions = new FilteredElementCollector(srcDoc)
                    .OfClass(typeof(DesignOption))
                    .Cast<DesignOption>()
                    .OrderBy(o => o.Name)
                    .ToList();

                if (allDesignOptions.Count == 0)
                {
                    skippedFiles.Add(srcPath);
                    RdoConverterHelpers.RdoCloseIfNeeded(srcDoc, needsClose);
                    continue;
                }

                // Facade detection here only decides what the picker is given; the loop still
                // limits the facade path to the first work item.
                bool isFacadeSource = DetectFacadeSource(srcDoc, allDesignOptions);
                List<string> existingViewParamNames = isFacadeSource ? CollectFacadeViewParamNames(srcDoc) : null;

                RdoPickerDialog dlg = new RdoPickerDialog(
                    srcDoc, allDesignOptions, showGapFields: true,
                    isFacadeSource: isFacadeSource, fxViewParamNames: existingViewParamNames,
                    appendColumns: masterColumns);
                dlg.Title = $"GarbeRen — {srcPath}";
                WindowInteropHelper dlgHelper = new WindowInteropHelper(dlg);
                dlgHelper.Owner = _uiapp.MainWindowHandle;
                if ((!dlg.ShowDialog() ?? false) || dlg.SelectedOptions.Count == 0)
                {
                    RdoConverterHelpers.RdoCloseIfNeeded(srcDoc, needsClose);
                    continue;
                }

                // When PathName is empty, the label built above is used instead, for example the
                // display name followed by [ACC] for a cloud source.
                string resolvedFilePathForToPlanes = !string.IsNullOrEmpty(srcDoc.PathName)
                    ? srcDoc.PathName
                    : srcPath;

                Autodesk.Revit.DB.ReferencePlane toPlane1 = null;
                Autodesk.Revit.DB.ReferencePlane toPlane2 = null;
                ResolveToPlanes(srcDoc, resolvedFilePathForToPlanes, ref toPlane1, ref toPlane2, needsClose);

                if (toPlane1 == null || toPlane2 == null)
                {
                    RdoConverterHelpers.RdoCloseIfNeeded(srcDoc, needsClose);
                    continue;
                }

                // The work item keeps the open Document, which the conversion loop closes through
                // RdoCloseIfNeeded after converting that file.
                sourceWorkItems.Add(new RdoSourceWorkItem
                {
                    SrcPath             = resolvedFilePathForToPlanes,
                    SrcDoc              = srcDoc,
                    NeedsClose          = needsClose,
                    SelectedOptions     = dlg.SelectedOptions,
                    DeleteOriginals     = dlg.DeleteOriginals,
                    ToPlane1            = toPlane1,
                    ToPlane2            = toPlane2,
                    OptionNameParamName = dlg.OptionNameParamName,
                    PrefixParamName     = dlg.PrefixParamName,
                    IncludeMMByOptionId = dlg.IncludeMMOptionIds,
                    OptionGapFt         = dlg.OptionGapFeet,
                    FileGapFt           = dlg.FileGapFeet,
                    AppendToColumn      = dlg.SelectedAppendColumn
                });
            }

            if (skippedFiles.Count > 0)
                MessageBox.Show(
                    "The following source file(s) contained no Design Options and were skipped:" + Environment.NewLine +
                    string.Join(Environment.NewLine, skippedFiles),
                    "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Information);

            if (sourceWorkItems.Count == 0)
                return Result.Cancelled;

            return Result.Succeeded;
        }

        // ── Detect whether a source is a Facade Tool model ──────────────────

        private static bool DetectFacadeSource(Document srcDoc, List<DesignOption> designOptions)
        {
            // Returns true when the source has at least one non-template plan view named with a
            // letter, digits and an underscore or hyphen, and no design option name starts with
            // Option followed by whitespace and digits. For example, a view F1_Level 1 with
            // options Tall and Short gives true, while adding an option named Option 2 gives
            // false.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(DetectFacadeSource)}");

            System.Text.RegularExpressions.Regex prefixRx =
                new System.Text.RegularExpressions.Regex(
                    @"^[A-Z]\d+[_\-]",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            System.Text.RegularExpressions.Regex tier2BRx =
                new System.Text.RegularExpressions.Regex(
                    @"^Option\s+\d+",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            bool hasPrefixedViews = new FilteredElementCollector(srcDoc)
                .OfClass(typeof(ViewPlan))
                .Cast<ViewPlan>()
                .Any(v => !v.IsTemplate && prefixRx.IsMatch(v.Name));

            bool hasTier2B = designOptions.Any(o => tier2BRx.IsMatch(o.Name));

            // Apply the detection rule
            return hasPrefixedViews && !hasTier2B;
        }

        // ── Collect all string parameter names of prefixed plan views (non-template views) ──

        private static List<string> CollectFacadeViewParamNames(Document srcDoc)
        {
            // Returns the distinct names of string-typed parameters found on non-template plan
            // views with a prefixed name, compared case-insensitively and sorted. These names go
            // to the option picker. A failure reading one view's parameters is logged, and that
            // view is skipped.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(CollectFacadeViewParamNames)}");

            System.Text.RegularExpressions.Regex prefixRx =
                new System.Text.RegularExpressions.Regex(
                    @"^[A-Z]\d+[_\-]",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            HashSet<string> names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (ViewPlan vp in new FilteredElementCollector(srcDoc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>())
            {
                if (vp.IsTemplate) continue;
                if (!prefixRx.IsMatch(vp.Name)) continue;
                try
                {
                    foreach (Parameter param in vp.Parameters)
                    {
                        if (param == null || param.Definition == null) continue;
                        if (string.IsNullOrWhiteSpace(param.Definition.Name)) continue;
                        if (param.StorageType != StorageType.String) continue;
                        names.Add(param.Definition.Name);
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogInfo($"{nameof(RdoConverterOrchestrator)}.{nameof(CollectFacadeViewParamNames)}: Skipped viewport parameter scan — {ex.Message}");
                }
            }

            return names.OrderBy(n => n).ToList();
        }

        // ── Resolve or prompt for To reference planes ─────────────────────────

        private void ResolveToPlanes(
            Document srcDoc,
            string srcPath,
            ref Autodesk.Revit.DB.ReferencePlane toPlane1,
            ref Autodesk.Revit.DB.ReferencePlane toPlane2,
            bool needsClose)
        {
            // Fills toPlane1 and toPlane2 for a source. Saved planes are loaded first, and loaded
            // planes that are no longer valid count as not found. In that case the user picks two
            // planes, which are then stored in the source document in their own transaction. A
            // failed save is logged, and the picked planes are still used. Cancelling the dialog
            // leaves both planes null, which makes Step 3 drop the source.
            Logger.LogDebug($"{nameof(RdoConverterOrchestrator)}.{nameof(ResolveToPlanes)}");

            bool autoLoaded = RdoReferencePlaneManager.LoadToPlanes(srcDoc, ref toPlane1, ref toPlane2);

            // If planes were auto-loaded but are invalid, treat as if no planes were found
            if (autoLoaded && (!toPlane1.IsValidObject || !toPlane2.IsValidObject))
            {
                autoLoaded = false;
                toPlane1 = null;
                toPlane2 = null;
            }

            if (!autoLoaded)
            {
                RdoPlanePickerDialog planeDlg = new RdoPlanePickerDialog(
                    srcDoc, System.IO.Path.GetFileName(srcPath));
                WindowInteropHelper planeHelper = new WindowInteropHelper(planeDlg);
                planeHelper.Owner = _uiapp.MainWindowHandle;
                if (!planeDlg.ShowDialog() ?? false)
                {
                    toPlane1 = null;
                    toPlane2 = null;
                    return;
                }
                toPlane1 = planeDlg.Plane1;
                toPlane2 = planeDlg.Plane2;

                using (Transaction saveTx = new Transaction(srcDoc, "Save RDO Converter To Planes"))
                {
                    FailureHandlingOptions fhOpts = saveTx.GetFailureHandlingOptions();
                    fhOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                    saveTx.SetFailureHandlingOptions(fhOpts);
                    saveTx.Start();
                    try
                    {
                        RdoReferencePlaneManager.SaveToPlanes(srcDoc, toPlane1, toPlane2);
                        saveTx.Commit();
                    }
                    catch (Exception saveEx)
                    {
                        saveTx.RollBack();
                        Logger.LogWarning($"{nameof(RdoConverterOrchestrator)}.{nameof(ResolveToPlanes)}: Failed to save To planes — {saveEx.Message}");
                        // Non-blocking - conversion can still proceed with the chosen planes
                    }
                }
            }
        }

    }
}
