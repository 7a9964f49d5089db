using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Structure;
using Singular.Contracts.Logging;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit;

/// <summary>
/// Copies drafting views, 2D schedules, group detail/legend-annotation children,
/// and callout / elevation / section views from a source annotation document
/// into the current Revit document after model views have been copied.
/// Detail annotation (text, dim, tags) is floor-plan-local and remains in
/// surviving model plans. The <c>IncludeDetailAnnotation</c> option independently
/// controls whether a detail-only drafting copy is produced for model views
/// whose scope box falls outside the Work Set Scope.
/// Runs once per batch from <see cref="AnnotationConverterService.ProcessAsync"/>,
/// after <see cref="RdoModelCopyService.ProcessAsync"/> has finished.
/// </summary>
public partial class RdoConverterService
{
    /// <summary>
    /// Restores the source view's CropBox flag to its original value.
    /// Used in finally blocks so the source doc is left as we found it.
    /// </summary>
    private static void RestoreSourceCrop(Document sourceDoc,
                                          View sourceView,
                                          string targetOptionName,
                                          Parameter cropParam,
                                          Parameter cropVisParam,
                                          Parameter annoCropParam,
                                          int origCrop,
                                          int origCropVis,
                                          int origAnnoCrop)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RestoreSourceCrop)}");
        try
        {
            using (var txn = new Transaction(sourceDoc,
                $"RDO: Restore crop on source '{sourceView.Name}'"))
            {
                txn.Start();
                // Each parameter is restored only if it exists and is writable. Missing ones are
                // skipped silently, and the others are still restored in the same transaction.
                if (cropParam != null && !cropParam.IsReadOnly)       cropParam.Set(origCrop);
                if (cropVisParam != null && !cropVisParam.IsReadOnly) cropVisParam.Set(origCropVis);
                if (annoCropParam != null && !annoCropParam.IsReadOnly) annoCropParam.Set(origAnnoCrop);
                txn.Commit();
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(RestoreSourceCrop)}: [{targetOptionName}] Restored crop on source view '{sourceView.Name}'");
            }
        }
        catch (Exception ex)
        {
            // The exception is swallowed so that a failed restore, called from a finally block,
            // cannot hide the exception that is already unwinding.
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(RestoreSourceCrop)}: Could not restore crop on source '{sourceView.Name}' — {ex.Message}");
        }
    }

    /// <summary>
    /// Disables the CropBox on the destination view so copied elements are not
    /// clipped outside their natural bounding box.
    /// Captures the original value by ref so <see cref="RestoreDestCrop"/> can re-enable it.
    /// </summary>
    private static void DisableDestCrop(Document destDoc,
                                        View destView,
                                        ref bool destCropWasChanged,
                                        ref Parameter destCropParam,
                                        ref int destCropOrigVal)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DisableDestCrop)}");
        // The outputs are reset first, so a caller that skips the restore when destCropWasChanged
        // is false never acts on values left over from an earlier view.
        destCropWasChanged = false;
        destCropParam = null;
        destCropOrigVal = 0;
        if (destView == null || !destView.IsValidObject) return;

        try
        {
            destCropParam = destView.get_Parameter(BuiltInParameter.VIEWER_CROP_REGION);
            if (destCropParam != null && !destCropParam.IsReadOnly)
            {
                destCropOrigVal = destCropParam.AsInteger();
                // The transaction only runs when crop is currently on. With a value of 0 nothing
                // changes, and destCropWasChanged stays false.
                if (destCropOrigVal != 0)
                {
                    using (var txn = new Transaction(destDoc,
                        $"RDO: Disable crop on dest '{destView.Name}'"))
                    {
                        txn.Start();
                        destCropParam.Set(0);
                        // Regenerate inside the transaction lets the view's extents reflect the
                        // disabled crop before the elements are copied in.
                        destDoc.Regenerate();
                        txn.Commit();
                        // This is set only after Commit returns. A failure leaves it false, and
                        // the warning path leaves the crop as it was.
                        destCropWasChanged = true;
                    }
                }
            }
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DisableDestCrop)}: Could not disable crop on dest '{destView.Name}' — {ex.Message}");
        }
    }

    /// <summary>
    /// Restores the destination view's CropBox value.
    /// Always called after <see cref="DisableDestCrop"/> even on error paths.
    /// </summary>
    private static void RestoreDestCrop(Document destDoc,
                                        View destView,
                                        Parameter destCropParam,
                                        int destCropOrigVal)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RestoreDestCrop)}");
        try
        {
            using (var txn = new Transaction(destDoc,
                $"RDO: Restore crop on dest '{destView.Name}'"))
            {
                txn.Start();
                // destCropParam is not null-checked. Call this only when DisableDestCrop set
                // destCropWasChanged, or the null reference is caught and only logged as a
                // warning.
                destCropParam.Set(destCropOrigVal);
                txn.Commit();
            }
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(RestoreDestCrop)}: Could not restore crop on dest '{destView.Name}' — {ex.Message}");
        }
    }

    /// <summary>
    /// Diagnostic: dump the elevation marker rotation + ref types + key element IDs
    /// on source vs destination, so we can tell whether OST_Viewers moves/rotates
    /// with the copy or stays as an orphan at its pre-copy location.
    /// Compare: if source is (0°, Elevation) and dest is (0°, Elevation) then
    /// the marker follows the model correctly and any remaining issue is visual
    /// placement on the crop window, not a transform discrepancy.
    /// </summary>
    private static void LogElevDiagnostics(Document sourceDoc,
                                           View sourceView,
                                           View destView,
                                           string targetOptionName,
                                           XYZ translation,
                                           IList<ElementId> elementIds)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(LogElevDiagnostics)}");
        try
        {
            var srcOrigin = sourceView.Origin;
            var dstOrigin = destView.Origin;
            // Example: a source origin of (10,0,0) and a destination origin of (15,2,0) give an
            // originDiff of (5,2,0). Compare this with worldTranslation in the next log lines.
            var originDiff = dstOrigin.Subtract(srcOrigin);
            var srcRight = sourceView.RightDirection;
            var srcUp = sourceView.UpDirection;
            var srcViewDir = sourceView.ViewDirection;
            var dstRight = destView.RightDirection;
            var dstUp = destView.UpDirection;
            var dstViewDir = destView.ViewDirection;

            var elemBreakdown = new Dictionary<string, int>();
            foreach (var id in elementIds)
            {
                var el = sourceDoc.GetElement(id);
                // A null element is counted under "?", and an element with no category is counted
                // by its runtime type name. The loop therefore never throws on a stale id.
                var cat = (el?.Category != null ? el.Category.Name : el?.GetType().Name) ?? "?";
                // The per-category counts add up to elementIds.Count, which is logged next to
                // them.
                if (!elemBreakdown.ContainsKey(cat)) elemBreakdown[cat] = 0;
                elemBreakdown[cat]++;
            }
            var catSummary = string.Join(", ", elemBreakdown.Select(kv => $"{kv.Key}={kv.Value}"));

            Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] view='{sourceView.Name}'→'{destView.Name}' elemCount={elementIds.Count} cats=[{catSummary}]");
            Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] srcOrigin=({srcOrigin.X:F3},{srcOrigin.Y:F3},{srcOrigin.Z:F3}) dstOrigin=({dstOrigin.X:F3},{dstOrigin.Y:F3},{dstOrigin.Z:F3}) originDiff=({originDiff.X:F3},{originDiff.Y:F3},{originDiff.Z:F3})");
            Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] worldTranslation=({translation.X:F3},{translation.Y:F3},{translation.Z:F3})");
            Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] srcRight=({srcRight.X:F3},{srcRight.Y:F3},{srcRight.Z:F3}) srcUp=({srcUp.X:F3},{srcUp.Y:F3},{srcUp.Z:F3}) srcViewDir=({srcViewDir.X:F3},{srcViewDir.Y:F3},{srcViewDir.Z:F3})");
            Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] dstRight=({dstRight.X:F3},{dstRight.Y:F3},{dstRight.Z:F3}) dstUp=({dstUp.X:F3},{dstUp.Y:F3},{dstUp.Z:F3}) dstViewDir=({dstViewDir.X:F3},{dstViewDir.Y:F3},{dstViewDir.Z:F3})");
        }
        catch (Exception ex)
        {
            // Diagnostics never stop the copy, because any failure is logged and discarded.
            Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] diagnostic failed for '{sourceView.Name}' — {ex.Message}");
        }
    }

    /// <summary>
    /// Deletes all annotation elements already present in the destination view.
    /// Called on the retry path after a grid overlap abort — ensures the retry
    /// starts from a clean destination, even if a previous failed import left
    /// stray elements in it.
    /// </summary>
    private static void ClearDestViewAnnotations(Document destDoc,
                                                  View destView,
                                                  string targetOptionName,
                                                  string reason)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ClearDestViewAnnotations)}");
        using (var txn = new Transaction(destDoc,
            $"RDO: Clear {reason} '{destView.Name}' for {targetOptionName}"))
        {
            txn.Start();

            var failureOptions = txn.GetFailureHandlingOptions();
            failureOptions.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            // SetClearAfterRollback drops the failures that were posted once the transaction rolls
            // back. Without it, a failed clear would leave them to be reported to the user after
            // the catch has already logged the problem.
            failureOptions.SetClearAfterRollback(true);
            txn.SetFailureHandlingOptions(failureOptions);

            try
            {
                var existingIds = new FilteredElementCollector(destDoc, destView.Id)
                    .WhereElementIsNotElementType()
                    .ToElementIds();

                // Exclude elements that can't be deleted — model elements, grids, the
                // view itself, bounding boxes, and anything owned by the view's category.
                var toDelete = existingIds
                    .Where(id =>
                    {
                        // The collector that is scoped to a view can return the view itself.
                        // Deleting it would remove the very target the retry is about to copy
                        // into.
                        if (id == destView.Id) return false;
                        var el = destDoc.GetElement(id);
                        if (el == null) return false;
                        // Elements without a category (or with a model category) cannot be
                        // deleted via Document.Delete() — skip them silently.
                        if (el.Category == null) return false;
                        // Only elements owned by the view (annotations and details) are cleared.
                        if (el.OwnerViewId != destView.Id) return false;
                        var catId  = new ElementId(el.Category.Id.Value);
                        // BuiltInCategory values are negative, so a category id widened to long
                        // has to be narrowed before the cast. An id above int.MaxValue wraps under
                        // unchecked, and any value that matches none of the excluded categories
                        // falls through as deletable.
                        var catInt = catId.Value > int.MaxValue ? unchecked((int)catId.Value) : (int)catId.Value;
                        var catType = (BuiltInCategory)catInt;
                        // Datum and host-model categories are kept. Deleting levels or grids here
                        // would take down every view and element that depends on them, not just
                        // this view's annotation.
                        if (catType == BuiltInCategory.INVALID
                         || catType == BuiltInCategory.OST_Levels
                         || catType == BuiltInCategory.OST_Grids
                         || catType == BuiltInCategory.OST_Walls
                         || catType == BuiltInCategory.OST_Floors
                         || catType == BuiltInCategory.OST_Roofs
                         || catType == BuiltInCategory.OST_Ceilings
                         || catType == BuiltInCategory.OST_Rooms) return false;
                        return true;
                    })
                    .ToList();

                if (toDelete.Count > 0)
                {
                    destDoc.Delete(toDelete);
                    Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ClearDestViewAnnotations)}: [{targetOptionName}] Cleared {toDelete.Count} existing annotations from {reason} '{destView.Name}' before copy");
                }

                // The commit sits inside the try, so a failed Delete rolls the whole clear back
                // and the view is left unchanged rather than half-cleared.
                txn.Commit();
            }
            catch (Exception ex)
            {
                txn.RollBack();
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(ClearDestViewAnnotations)}: [{targetOptionName}] Could not clear {reason} '{destView.Name}' — {ex.Message}");
            }
        }
    }

    /// <summary>
    /// Moves the elevation marker (the OST_Viewers element) of the destination
    /// elevation/section view in plan by the X/Y part of
    /// <paramref name="translation"/>.
    /// Reports by ref whether the move succeeded and which marker element was
    /// moved, so <see cref="RestoreElevMarker"/> can move it back afterwards.
    /// </summary>
    private static void MoveElevMarker(Document destDoc,
                                       View destView,
                                       XYZ translation,
                                       string targetOptionName,
                                       ref bool elevMarkerMoved,
                                       ref ElementId elevMarkerViewerId)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(MoveElevMarker)}");
        elevMarkerMoved = false;
        elevMarkerViewerId = ElementId.InvalidElementId;

        try
        {
            // Find the OST_Viewers element whose name matches the destination
            // view (the elevation marker label) among the view's dependent
            // Viewers elements.
            var destSection = destView as ViewSection;
            if (destSection != null)
            {
                var viewerCategory = new ElementCategoryFilter(BuiltInCategory.OST_Viewers);
                foreach (var depId in destSection.GetDependentElements(viewerCategory))
                {
                    var depEl = destDoc.GetElement(depId);
                    // The first dependent viewer whose name matches exactly, using an ordinal and
                    // case-sensitive comparison, is the one taken.
                    if (depEl != null && string.Compare(depEl.Name, destSection.Name, StringComparison.Ordinal) == 0)
                    {
                        elevMarkerViewerId = depId;
                        break;
                    }
                }
            }

            if (elevMarkerViewerId != ElementId.InvalidElementId)
            {
                using (var txn = new Transaction(destDoc,
                    $"RDO: Move elev marker '{destView.Name}' to quadrant slot"))
                {
                    txn.Start();

                    var failureOptions = txn.GetFailureHandlingOptions();
                    failureOptions.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                    txn.SetFailureHandlingOptions(failureOptions);

                    try
                    {
                        ElementTransformUtils.MoveElements(
                            destDoc,
                            new List<ElementId> { elevMarkerViewerId },
                            new XYZ(translation.X, translation.Y, 0));

                        txn.Commit();
                        // This is set only after a successful Commit, and it is the signal to call
                        // RestoreElevMarker later.
                        elevMarkerMoved = true;
                        // The origin is read after the commit, so the log shows where the view
                        // ended up after the marker move.
                        var dstOriginAfter = destView.Origin;
                        Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] {nameof(MoveElevMarker)}: moved '{destView.Name}' marker by ({translation.X:F3},{translation.Y:F3},0) → newOrigin=({dstOriginAfter.X:F3},{dstOriginAfter.Y:F3},{dstOriginAfter.Z:F3})");
                    }
                    catch (Exception ex)
                    {
                        txn.RollBack();
                        Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] {nameof(MoveElevMarker)} FAILED for '{destView.Name}': {ex.Message}");
                    }
                }
            }
            else
            {
                Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] {nameof(MoveElevMarker)}: no OST_Viewers element found for '{destView.Name}'");
            }
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] {nameof(MoveElevMarker)} error: {ex.Message}");
        }
    }

    /// <summary>
    /// Moves the marker by the negated X/Y of the same translation given to MoveElevMarker, so it
    /// only returns to its start when both calls get the same vector. Call it only when
    /// MoveElevMarker reported elevMarkerMoved as true, because an invalid id makes the move throw,
    /// and that failure is only logged.
    /// </summary>
    private static void RestoreElevMarker(Document destDoc,
                                          View destView,
                                          XYZ translation,
                                          string targetOptionName,
                                          ElementId elevMarkerViewerId)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RestoreElevMarker)}");
        try
        {
            using (var txn = new Transaction(destDoc,
                $"RDO: Restore elev marker '{destView.Name}'"))
            {
                txn.Start();
                var failureOptions = txn.GetFailureHandlingOptions();
                failureOptions.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                txn.SetFailureHandlingOptions(failureOptions);
                try
                {
                    ElementTransformUtils.MoveElements(
                        destDoc,
                        new List<ElementId> { elevMarkerViewerId },
                        new XYZ(-translation.X, -translation.Y, 0));
                    txn.Commit();
                    var dstOriginAfter = destView.Origin;
                    Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] {nameof(RestoreElevMarker)}: restored '{destView.Name}' marker → origin=({dstOriginAfter.X:F3},{dstOriginAfter.Y:F3},{dstOriginAfter.Z:F3})");
                }
                catch (Exception ex)
                {
                    txn.RollBack();
                    Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] {nameof(RestoreElevMarker)} FAILED for '{destView.Name}': {ex.Message}");
                }
            }
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] {nameof(RestoreElevMarker)} error: {ex.Message}");
        }
    }

    /// <summary>
    /// Try to copy all elements in one batch.
    /// If successful, detail is confirmed — return immediately.
    /// If batch fails, fall back to per-element copy.
    /// <paramref name="detailCopiedCount"/> records how many elements were
    /// successfully copied (batch path) or how many succeeded individually
    /// (per-element path).
    /// </summary>
    private static void CopyElementsBatchWithFallback(Document sourceDoc,
                                                       Document destDoc,
                                                       View sourceView,
                                                       View destView,
                                                       IList<ElementId> ids,
                                                       Transform xform,
                                                       bool isElevOrSection,
                                                       ref bool detailCopied,
                                                       ref int detailCopiedCount,
                                                       List<RdoElementFailure> skippedElements)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyElementsBatchWithFallback)}");
        // A null or empty id list returns before any transaction starts, and the ref outputs are
        // left exactly as the caller passed them.
        if (ids == null || ids.Count == 0) return;

        bool batchSucceeded = false;
        // For elevation and section views the batch copy is never tried, and every element goes
        // through its own transaction. That way one element that cannot be placed does not abort
        // the rest.
        if (!isElevOrSection)
        {
            using (var txn = new Transaction(destDoc,
                $"RDO: Copy detail elements — {sourceView.Name}"))
            {
                txn.Start();
                var failureOptions = txn.GetFailureHandlingOptions();
                failureOptions.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                failureOptions.SetClearAfterRollback(true);
                txn.SetFailureHandlingOptions(failureOptions);
                try
                {
                    var batchResult = ElementTransformUtils.CopyElements(
                        sourceView, ids, destView, xform, MakeCopyPasteOptions());

                    // The flag and the count are set only once Commit reports Committed, so a
                    // rolled-back batch leaves them untouched and the per-element pass runs.
                    if (txn.Commit() == TransactionStatus.Committed)
                    {
                        detailCopied = true;
                        // A null result from CopyElements counts as zero copied rather than throwing.
                        detailCopiedCount += batchResult?.Count ?? 0;
                        batchSucceeded = true;
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(CopyElementsBatchWithFallback)}: Detail batch copy failed for view '{sourceView.Name}' — {ex.Message}. Falling back to per-element copy.");
                    txn.RollBack();
                }
            }
        }

        // Per-element fallback (also used for elev/section views)
        if (!batchSucceeded)
        {
            int batchElementsCopied = 0;
            int batchElementsSkipped = 0;
            foreach (var elemId in ids)
            {
                // There is one transaction per element, so a failing element rolls back only its
                // own copy. Elements copied before it stay committed.
                using (var txn = new Transaction(destDoc,
                    $"RDO: Copy detail element {elemId.Value} — {sourceView.Name}"))
                {
                    txn.Start();
                    var failureOptions = txn.GetFailureHandlingOptions();
                    failureOptions.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                    failureOptions.SetClearAfterRollback(true);
                    txn.SetFailureHandlingOptions(failureOptions);
                    try
                    {
                        ElementTransformUtils.CopyElements(
                            sourceView, new[] { elemId }, destView, xform, MakeCopyPasteOptions());

                        batchElementsCopied++;
                        // detailCopiedCount goes up by one for each id that succeeds on this path,
                        // even if the copy expanded one id into several elements.
                        detailCopiedCount++;
                        // Per-element path is the authoritative "did the elements
                        // actually land?" signal. For non-elev/section the batch
                        // path already sets detailCopied; for elev/section this
                        // keeps the coarse flag consistent with the actual count.
                        detailCopied = true;
                        txn.Commit();
                    }
                    catch (Exception ex)
                    {
                        batchElementsSkipped++;
                        // The source element is looked up only to give the log and the failure
                        // record a type and a category. A missing element is recorded as "?"
                        // instead of throwing inside the catch.
                        var fallbackElem = sourceDoc.GetElement(elemId);
                        var fallbackType = fallbackElem != null ? fallbackElem.GetType().Name : "?";
                        var fallbackCat = fallbackElem?.Category != null ? fallbackElem.Category.Name : "?";
                        var logPrefix = isElevOrSection ? "[ELEV-DIAG] FAIL" : nameof(RdoConverterService);
                        Logger.LogWarning($"{logPrefix}: id={elemId.Value} type={fallbackType} cat={fallbackCat} view='{sourceView.Name}'→'{destView.Name}' xform={(xform.IsIdentity ? "Identity" : $"T=({xform.Origin.X:F2},{xform.Origin.Y:F2},{xform.Origin.Z:F2})")} — {ex.Message}");
                        // Every element that is skipped on this path gets one RdoElementFailure
                        // entry. skippedElements must not be null, or the catch itself throws.
                        skippedElements.Add(new RdoElementFailure
                        {
                            Id       = elemId.Value,
                            Category = fallbackCat,
                            Reason   = ex.Message
                        });
                        txn.RollBack();
                    }
                }
            }
            // This is already set inside the loop for each success, so this line repeats that
            // result.
            if (batchElementsCopied > 0) detailCopied = true;
            var logPrefixFallback = isElevOrSection ? "[ELEV-DIAG] FALLBACK" : nameof(RdoConverterService);
            Logger.LogWarning($"{logPrefixFallback}: view='{sourceView.Name}'→'{destView.Name}' ok={batchElementsCopied} skipped={batchElementsSkipped}");
        }
    }
}
