using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.DB;

using GarbeRen.DataIsolation;

namespace GarbeRen.Revit;

public partial class RdoConverterService
{
   /// <summary>
   /// Restores the crop, crop-visibility and annotation-crop values on the source view
   /// that were captured before the copy.
   /// </summary>
   private static void RestoreSourceCrop(Document sourceDoc, View sourceView, string targetOptionName, Parameter? cropParam, Parameter? cropVisParam, Parameter? annoCropParam, Int32 origCrop, Int32 origCropVis, Int32 origAnnoCrop)
   {
      Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RestoreSourceCrop)}", null);
      try
      {
         using var restoreTx = new Transaction( sourceDoc, $"RDO: Restore crop on source '{sourceView.Name}'" );
         restoreTx.Start();
         // Each value is written only when its parameter exists and is writable. All three writes
         // share one transaction. A failure is logged and not rethrown, so the conversion goes on
         // with the source view's crop left as it is.
         if (cropParam is not null && !cropParam.IsReadOnly) cropParam.Set(origCrop);
         if (cropVisParam is not null && !cropVisParam.IsReadOnly) cropVisParam.Set(origCropVis);
         if (annoCropParam is not null && !annoCropParam.IsReadOnly) annoCropParam.Set(origAnnoCrop);
         restoreTx.Commit();
         Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(RestoreSourceCrop)}: [{targetOptionName}] Restored crop on source view '{sourceView.Name}'");
      }
      catch (Exception restoreEx)
      {
         Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(RestoreSourceCrop)}: Could not restore crop on source '{sourceView.Name}' — {restoreEx.Message}");
      }
   }

   /// <summary>
   /// Phase 9: Temporarily disable the crop region on the destination view so that
   /// copied elements are not clipped during element copy. Captures the original
   /// crop-active state for restore.
   /// </summary>
   /// <param name="destDoc">Destination document.</param>
   /// <param name="destView">Destination view.</param>
   /// <param name="destCropWasChanged">[OUT] True if the crop flag was changed.</param>
   /// <param name="destCropParam">[OUT] Parameter handle needed for restore.</param>
   /// <param name="destCropOrigVal">[OUT] Original crop-active integer value.</param>
   private static void DisableDestCrop(Document destDoc, View destView, ref Boolean destCropWasChanged, ref Parameter? destCropParam, ref Int32 destCropOrigVal)
   {
      Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DisableDestCrop)}", null);
      // The outputs are reset first, so an early return or a caught failure always reports
      // "nothing changed" rather than leaving stale values from the caller.
      destCropWasChanged = false;
      destCropParam = null;
      destCropOrigVal = 0;
      if (destView is null || !destView.IsValidObject) return;
      try
      {
         destCropParam = destView.get_Parameter(BuiltInParameter.VIEWER_CROP_REGION);
         if (destCropParam is not null && !destCropParam.IsReadOnly)
         {
            destCropOrigVal = destCropParam.AsInteger();
            // A value of 0 means cropping is already off. Nothing is changed then, and
            // destCropWasChanged stays false, so there is nothing to restore.
            if (destCropOrigVal != 0)
            {
               using var dt = new Transaction(destDoc, $"RDO: Disable crop on dest '{destView.Name}'");
               dt.Start();
               destCropParam.Set(0);
               // Regenerating inside the transaction makes the turned-off crop take effect before
               // any copy runs, so copied elements are not clipped by the old crop boundary.
               destDoc.Regenerate();
               dt.Commit();
               destCropWasChanged = true;
            }
         }
      }
      catch (Exception dcEx)
      {
         Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DisableDestCrop)}: Could not disable crop on dest '{destView.Name}' — {dcEx.Message}");
      }
   }

   /// <summary>
   /// Phase 9: Restore the crop-active state on the destination view after all element copies
   /// are complete.
   /// </summary>
   private static void RestoreDestCrop(Document destDoc, View destView, Parameter? destCropParam, Int32 destCropOrigVal)
   {
      Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RestoreDestCrop)}", null);
      try
      {
         using var rst = new Transaction(destDoc, $"RDO: Restore crop on dest '{destView.Name}'");
         rst.Start();
         destCropParam!.Set(destCropOrigVal);
         rst.Commit();
      }
      catch (Exception ex)
      {
         Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(RestoreDestCrop)}: Could not restore crop on dest '{destView.Name}' — {ex.Message}");
      }
   }

   /// <summary>
   /// Logs the source/destination view geometry plus the world translation for one
   /// Elevation copy. Each line is prefixed [ELEV-DIAG] so it can be grepped out of the log.
   /// </summary>
   private static void LogElevDiagnostics(Document sourceDoc, View sourceView, View destView, String targetOptionName, XYZ translation, IList<ElementId> elementIds)
   {
      Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(LogElevDiagnostics)}", null);
      try
      {
         XYZ srcOrigin = sourceView.Origin;
         XYZ dstOrigin = destView.Origin;
         // The origin difference is destination minus source. It can be compared against the world
         // translation logged below to check whether the views line up.
         XYZ originDiff = dstOrigin.Subtract(srcOrigin);
         XYZ srcR = sourceView.RightDirection;
         XYZ srcU = sourceView.UpDirection;
         XYZ srcV = sourceView.ViewDirection;
         XYZ dstR = destView.RightDirection;
         XYZ dstU = destView.UpDirection;
         XYZ dstV = destView.ViewDirection;
         Dictionary<String, Int32> cats = new Dictionary<String, Int32>();
         foreach (ElementId eid in elementIds)
         {
            Element? el = sourceDoc.GetElement(eid);
            // The key is the category name, then the runtime type name for elements with no
            // category, then "?" for ids not found in sourceDoc.
            String? cat = el?.Category?.Name ?? el?.GetType().Name;
            if (cat is null) cat = "?";
            if (!cats.ContainsKey(cat)) cats[cat] = 0;
            cats[cat]++;
         }
         String catStr = String.Join(", ", cats.Select(kv => $"{kv.Key}={kv.Value}"));
         Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] view='{sourceView.Name}'→'{destView.Name}' elemCount={elementIds.Count} cats=[{catStr}]");
         Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] srcOrigin=({srcOrigin.X:F3},{srcOrigin.Y:F3},{srcOrigin.Z:F3}) dstOrigin=({dstOrigin.X:F3},{dstOrigin.Y:F3},{dstOrigin.Z:F3}) originDiff=({originDiff.X:F3},{originDiff.Y:F3},{originDiff.Z:F3})");
         Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] worldTranslation=({translation.X:F3},{translation.Y:F3},{translation.Z:F3})");
         Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] srcRight=({srcR.X:F3},{srcR.Y:F3},{srcR.Z:F3}) srcUp=({srcU.X:F3},{srcU.Y:F3},{srcU.Z:F3}) srcViewDir=({srcV.X:F3},{srcV.Y:F3},{srcV.Z:F3})");
         Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] dstRight=({dstR.X:F3},{dstR.Y:F3},{dstR.Z:F3}) dstUp=({dstU.X:F3},{dstU.Y:F3},{dstU.Z:F3}) dstViewDir=({dstV.X:F3},{dstV.Y:F3},{dstV.Z:F3})");
      }
      catch (Exception diagEx)
      {
         Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] diagnostic failed for '{sourceView.Name}' — {diagEx.Message}");
      }
   }

   /// <summary>
   /// Delete every non-element-type element currently owned by destView (other than
   /// the view itself) before copying into it.
   /// </summary>
   private static void ClearDestViewAnnotations(Document destDoc, View destView, String targetOptionName, String reason)
   {
      Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ClearDestViewAnnotations)}", null);
      using var clearTx = new Transaction(destDoc, $"RDO: Clear {reason} '{destView.Name}' for {targetOptionName}");
      clearTx.Start();
      var clearOpts = clearTx.GetFailureHandlingOptions();
      clearOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
      // Failures still pending when this transaction rolls back are discarded instead of being
      // reported.
      clearOpts.SetClearAfterRollback(true);
      clearTx.SetFailureHandlingOptions(clearOpts);
      try
      {
         // The collector scoped to destView's id returns elements visible in that view, and the
         // owner-view filter keeps only those owned by that view. Element types are excluded so
         // shared types are never deleted. The view's own id is filtered out so the view is not
         // deleted along with its contents.
         var existing = new FilteredElementCollector(destDoc, destView.Id)
            .WhereElementIsNotElementType()
            .WherePasses(new ElementOwnerViewFilter(destView.Id))
            .ToElementIds()
            .Where(id => id != destView.Id)
            .ToList();
         if (existing.Count > 0)
         {
            destDoc.Delete(existing);
            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ClearDestViewAnnotations)}: [{targetOptionName}] Cleared {existing.Count} existing annotations from {reason} '{destView.Name}' before copy");
         }
         clearTx.Commit();
      }
      catch (Exception clearEx)
      {
         // Rolling back undoes any partial delete. The target view is then either fully cleared or
         // left untouched, and the copy still goes ahead.
         clearTx.RollBack();
         Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(ClearDestViewAnnotations)}: [{targetOptionName}] Could not clear {reason} '{destView.Name}' — {clearEx.Message}");
      }
   }

   /// <summary>
   /// Move the OST_Viewers element linked to an elevation view by the plan-plane
   /// part of the translation. Returns the OST_Viewers element id and a flag
   /// describing whether the move committed.
   /// </summary>
   private static void MoveElevMarker(Document destDoc, View destView, XYZ translation, String targetOptionName, ref Boolean elevMarkerMoved, ref ElementId elevMarkerViewerId)
   {
      Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(MoveElevMarker)}", null);
      elevMarkerMoved = false;
      elevMarkerViewerId = ElementId.InvalidElementId;
      try
      {
         if (destView is ViewSection destElevSection)
         {
            var viewersCatFilter = new ElementCategoryFilter(BuiltInCategory.OST_Viewers);
            foreach (ElementId dependentId in destElevSection.GetDependentElements(viewersCatFilter))
            {
               Element? dep = destDoc.GetElement(dependentId);
               // The marker is matched by an ordinal, case-sensitive name compare against the
               // elevation view. The first match wins. A view that is not a ViewSection never
               // finds a marker.
               if (dep is not null && String.CompareOrdinal(dep.Name, destElevSection.Name) == 0)
               {
                  elevMarkerViewerId = dependentId;
                  break;
               }
            }
         }

         if (elevMarkerViewerId != ElementId.InvalidElementId)
         {
            using var moveTx = new Transaction(destDoc, $"RDO: Move elev marker '{destView.Name}' to quadrant slot");
            moveTx.Start();
            var moveOpts = moveTx.GetFailureHandlingOptions();
            moveOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            moveTx.SetFailureHandlingOptions(moveOpts);
            try
            {
               // Z is dropped, so the marker moves only in the plan plane. For example, a
               // translation of (10, 5, 3) moves it by (10, 5, 0).
               ElementTransformUtils.MoveElements(destDoc, new List<ElementId> { elevMarkerViewerId }, new XYZ(translation.X, translation.Y, 0));
               moveTx.Commit();
               // This is set only after Commit succeeds. Callers should call RestoreElevMarker
               // only when this is true.
               elevMarkerMoved = true;
               XYZ newOrigin = destView.Origin;
               Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] {nameof(MoveElevMarker)}: moved '{destView.Name}' marker by ({translation.X:F3},{translation.Y:F3},0) → newOrigin=({newOrigin.X:F3},{newOrigin.Y:F3},{newOrigin.Z:F3})");
            }
            catch (Exception moveEx)
            {
               moveTx.RollBack();
               Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] {nameof(MoveElevMarker)} FAILED for '{destView.Name}': {moveEx.Message}");
            }
         }
         else
         {
            Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] {nameof(MoveElevMarker)}: no OST_Viewers element found for '{destView.Name}'");
         }
      }
      catch (Exception moveCatchEx)
      {
         Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] {nameof(MoveElevMarker)} error: {moveCatchEx.Message}");
      }
   }

   /// <summary>
   /// Move the elevation marker back by (-X, -Y, 0) of the translation.
   /// </summary>
   private static void RestoreElevMarker(Document destDoc, View destView, XYZ translation, String targetOptionName, ElementId elevMarkerViewerId)
   {
      Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RestoreElevMarker)}", null);
      try
      {
         using var restoreTx = new Transaction(destDoc, $"RDO: Restore elev marker '{destView.Name}'");
         restoreTx.Start();
         var restoreOpts = restoreTx.GetFailureHandlingOptions();
         restoreOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
         restoreTx.SetFailureHandlingOptions(restoreOpts);
         try
         {
            // This applies the exact inverse of the move in MoveElevMarker. For example, a
            // translation of (10, 5, 3) moves the marker back by (-10, -5, 0). The same
            // translation and the viewer id from that call must be passed.
            ElementTransformUtils.MoveElements(destDoc, new List<ElementId> { elevMarkerViewerId }, new XYZ(-translation.X, -translation.Y, 0));
            restoreTx.Commit();
            XYZ originAfter = destView.Origin;
            Logger.LogInfo($"[ELEV-DIAG] [{targetOptionName}] {nameof(RestoreElevMarker)}: restored '{destView.Name}' marker → origin=({originAfter.X:F3},{originAfter.Y:F3},{originAfter.Z:F3})");
         }
         catch (Exception restoreEx)
         {
            restoreTx.RollBack();
            Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] {nameof(RestoreElevMarker)} FAILED for '{destView.Name}': {restoreEx.Message}");
         }
      }
      catch (Exception restoreOuterEx)
      {
         Logger.LogWarning($"[ELEV-DIAG] [{targetOptionName}] {nameof(RestoreElevMarker)} error: {restoreOuterEx.Message}");
      }
   }

   /// <summary>
   /// Copy elements in a single batch transaction; falls back to per-element transactions
   /// on failure. Elevation/section views always use the per-element path.
   /// </summary>
   /// <param name="sourceDoc">Source document.</param>
   /// <param name="destDoc">Destination document.</param>
   /// <param name="sourceView">Source view (drafting or elevation).</param>
   /// <param name="destView">Destination view.</param>
   /// <param name="ids">Element IDs to copy.</param>
   /// <param name="xform">Copy transform.</param>
   /// <param name="isElevOrSection">True for elevation/section views (per-element path always used).</param>
   /// <param name="detailCopied">[IN/OUT] Set to true after any successful copy.</param>
   /// <param name="detailCopiedCount">[IN/OUT] Accumulates total copied element count.</param>
   /// <param name="skippedElements">[IN] List to record skipped elements.</param>
   private static void CopyElementsBatchWithFallback(Document sourceDoc, Document destDoc, View sourceView, View destView,
      IList<ElementId> ids, Transform xform, Boolean isElevOrSection,
      ref Boolean detailCopied, ref Int32 detailCopiedCount, List<RdoElementFailure> skippedElements)
   {
      Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyElementsBatchWithFallback)}", null);
      // A null or empty id list returns at once, leaving detailCopied and detailCopiedCount
      // unchanged.
      if (ids == null || ids.Count == 0) return;
      Boolean copyOk = false;

      // For elevation/section views, skip the batch attempt and go straight to per-element copy.
      if (!isElevOrSection)
      {
         using var detailTx = new Transaction(destDoc, $"RDO: Copy detail elements — {sourceView.Name}");
         detailTx.Start();
         var cOpts = detailTx.GetFailureHandlingOptions();
         cOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
         cOpts.SetClearAfterRollback(true);
         detailTx.SetFailureHandlingOptions(cOpts);
         try
         {
            // The batch copy is all-or-nothing. If it throws, the whole transaction is rolled back
            // and every id is retried one by one below, so a single bad element does not drop the
            // rest.
            var copyIds = Autodesk.Revit.DB.ElementTransformUtils.CopyElements(sourceView, ids, destView,
               xform,
               MakeCopyPasteOptions());
            // The flag and the count are set only once Commit reports Committed, so a rolled-back
            // batch leaves them untouched and the per-element pass runs.
            if (detailTx.Commit() == TransactionStatus.Committed)
            {
               detailCopied = true;
               // This adds the number of ids the copy returned, not the number requested.
               detailCopiedCount += copyIds?.Count ?? 0;
               copyOk = true;
            }
         }
         catch (Exception detailCopyEx)
         {
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(CopyElementsBatchWithFallback)}: Detail batch copy failed for view '{sourceView.Name}' — {detailCopyEx.Message}. Falling back to per-element copy.");
            detailTx.RollBack();
         }
      }

      if (!copyOk)
      {
         int singleOk = 0;
         int singleSkipped = 0;
         foreach (var eid in ids)
         {
            // Each element gets its own transaction, so a failure rolls back only that element.
            // Its id, category and message are recorded in skippedElements.
            using var top = new Transaction(destDoc, $"RDO: Copy detail element {eid.Value} — {sourceView.Name}");
            top.Start();
            var tOpts = top.GetFailureHandlingOptions();
            tOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            tOpts.SetClearAfterRollback(true);
            top.SetFailureHandlingOptions(tOpts);
            try
            {
               Autodesk.Revit.DB.ElementTransformUtils.CopyElements(sourceView, new List<ElementId> { eid }, destView,
                  xform,
                  MakeCopyPasteOptions());
               singleOk++;
               detailCopiedCount++;
               detailCopied = true;
               top.Commit();
            }
            catch (Exception singleEx)
            {
               singleSkipped++;
               var srcEl = sourceDoc.GetElement(eid);
               String elType = srcEl is not null ? srcEl.GetType().Name : "?";
               String elCat = srcEl?.Category is not null ? srcEl.Category.Name : "?";
               // Elevation and section failures carry the [ELEV-DIAG] prefix so they can be
               // grepped out with the other diagnostics.
               String prefix = isElevOrSection ? "[ELEV-DIAG] FAIL" : $"{nameof(RdoConverterService)}";
               // For a non-identity transform, only its origin (the translation) is logged, to two
               // decimals.
               Logger.LogWarning($"{prefix}: id={eid.Value} type={elType} cat={elCat} view='{sourceView.Name}'→'{destView.Name}' xform={(xform.IsIdentity ? "Identity" : $"T=({xform.Origin.X:F2},{xform.Origin.Y:F2},{xform.Origin.Z:F2})")} — {singleEx.Message}");
               skippedElements.Add(new RdoElementFailure { Id = eid.Value, Category = elCat, Reason = singleEx.Message });
               top.RollBack();
            }
         }
         if (singleOk > 0) detailCopied = true;
         {
            string fallbackPrefix = isElevOrSection ? "[ELEV-DIAG] FALLBACK" : $"{nameof(RdoConverterService)}";
            // This summary is logged whenever the per-element path ran, even when every element
            // copied.
            Logger.LogWarning($"{fallbackPrefix}: view='{sourceView.Name}'→'{destView.Name}' ok={singleOk} skipped={singleSkipped}");
         }
      }
   }
}
