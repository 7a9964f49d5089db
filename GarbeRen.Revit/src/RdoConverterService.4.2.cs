/*
 * Copies Revit elements from a source document into a destination document and computes the
 * transform used for that copy. ComputeCopyTransform runs first: it needs a scope box in the
 * destination to size grid slots, records destination elements of the target design option,
 * intersects two reference planes, derives an XY slot translation and adds an inverse rotation
 * when walls are mostly diagonal. The copy helpers then apply ctx.Transform.CopyTransform, each in
 * its own destination transaction with the same failure setup. Design-option elements go in one
 * all-or-nothing batch, while main-model elements fall back from batch to 50-element chunks to
 * single elements.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
    /// <summary>
    /// RDO Converter service.
    /// Copies the target Design Option's elements and main model elements into the destination document.
    /// </summary>
    public partial class RdoConverterService
    {
        // ----------------------------------------------------------------
        // Step 2b: Element copy helpers
        // ----------------------------------------------------------------

        // Copies all Design Option elements to destDoc as ONE batch.
        // Also collects new destDoc IDs into copiedModelIds for scope box containment check.
        private static void CopyDesignOptionElements(
            Document doc, Document destDoc, List<ElementId> designOptionElemIds,
            Transform copyTransform, string targetOptionName,
            List<ElementId> copiedModelIds)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(CopyDesignOptionElements)}");

            // An empty id list returns before any transaction is opened, so nothing is added to
            // copiedModelIds and no info line is logged.
            if (designOptionElemIds.Count == 0) return;

            using (var t = new Transaction(destDoc,
                $"RDO: Copy DesignOption elements from source"))
            {
                t.Start();

                // Failure handling is set after Start and before the copy, so failures posted
                // while CopyElements runs go to RdoSuppressWarningsPreprocessor;
                // SetClearAfterRollback(true) clears them if the transaction is rolled back. The
                // same four-line setup is repeated in every copy helper below.
                var fho = t.GetFailureHandlingOptions();
                fho.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                fho.SetClearAfterRollback(true);
                t.SetFailureHandlingOptions(fho);

                try
                {
                    var copiedIds = ElementTransformUtils.CopyElements(
                        doc, designOptionElemIds, destDoc, copyTransform,
                        MakeCopyPasteOptions());

                    if (copiedIds != null)
                        copiedModelIds.AddRange(copiedIds);

                    Logger.LogInfo($"{LogClassName}.{nameof(CopyDesignOptionElements)}: [{targetOptionName}] {copiedIds?.Count ?? 0} elements copied");
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"{LogClassName}.{nameof(CopyDesignOptionElements)}: DesignOption copy failed — {ex.Message}");
                    // Rolling back before rethrowing leaves destDoc unchanged and passes the
                    // exception to the caller instead of retrying in smaller pieces.
                    t.RollBack();
                    throw;
                }

                // Commits only when the copy did not throw; a failed copy is rolled back and rethrown.
                // Unlike the main-model path there is no chunked fallback, and these ids go only
                // into copiedModelIds.
                t.Commit();
            }
        }

        // Copies main model elements to destDoc as one batch first.
        // If the batch fails, falls back to chunks of 50; a chunk that fails
        // is copied element-by-element so individual failures are isolated.
        private static void CopyMainModelElements(
            Document doc, Document destDoc, List<ElementId> mainModelElemIds,
            Transform copyTransform, string targetOptionName,
            List<ElementId> copiedModelIds, List<ElementId> copiedMMIds,
            ref int mmCopied, ref int mmSkipped)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(CopyMainModelElements)}");

            // With no main-model ids, mmCopied and mmSkipped keep their incoming values and
            // nothing is logged.
            if (mainModelElemIds.Count == 0) return;

            // Fast path with the whole list in one transaction. TryCopyBatch returns false both
            // when the copy throws and when it yields no ids, and either case sends every id
            // through the chunked path.
            bool batchSuccess = TryCopyBatch(
                doc, destDoc, mainModelElemIds, copyTransform,
                "RDO: Copy MainModel elements (batch)",
                copiedModelIds, copiedMMIds, ref mmCopied);

            if (!batchSuccess)
                CopyMainModelChunked(doc, destDoc, mainModelElemIds, copyTransform,
                    copiedModelIds, copiedMMIds, ref mmCopied, ref mmSkipped);

            Logger.LogInfo($"{LogClassName}.{nameof(CopyMainModelElements)}: [{targetOptionName}] {mmCopied} copied, {mmSkipped} skipped out of {mainModelElemIds.Count} attempted");
        }

        /// <summary>
        /// Copies elementIds in one destDoc transaction and reports whether anything was copied. On
        /// success it appends the new ids to both lists and sets mmCopied to the batch count,
        /// replacing rather than adding to its previous value.
        /// </summary>
        private static bool TryCopyBatch(
            Document doc, Document destDoc, List<ElementId> elementIds,
            Transform copyTransform, string transactionName,
            List<ElementId> copiedModelIds, List<ElementId> copiedMMIds,
            ref int mmCopied)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(TryCopyBatch)}");

            using (var t = new Transaction(destDoc, transactionName))
            {
                t.Start();

                var fho = t.GetFailureHandlingOptions();
                fho.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                fho.SetClearAfterRollback(true);
                t.SetFailureHandlingOptions(fho);

                try
                {
                    var copiedIds = ElementTransformUtils.CopyElements(
                        doc, elementIds, destDoc, copyTransform, MakeCopyPasteOptions());

                    if (copiedIds != null && copiedIds.Count > 0)
                    {
                        copiedModelIds.AddRange(copiedIds);
                        copiedMMIds.AddRange(copiedIds);
                        mmCopied = copiedIds.Count;
                        t.Commit();
                        return true;
                    }
                    // A null or empty result still commits, adding no elements, and returns false
                    // so the caller retries in chunks.
                    t.Commit();
                    return false;
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"{LogClassName}.{nameof(TryCopyBatch)}: batch copy failed — {ex.Message}. Falling back to chunked copy.");
                    // Rollback discards the partial batch, so the chunked fallback starts from the
                    // same destDoc state as before the batch.
                    t.RollBack();
                    return false;
                }
            }
        }

        /// <summary>
        /// Splits the ids into consecutive chunks of 50 and copies each in its own transaction, so
        /// a failing chunk does not undo chunks already committed. Example: 120 ids give chunks of
        /// 50, 50 and 20; if only the second throws, the first and third are copied whole and the
        /// second's 50 ids go through CopyElementsIndividually.
        /// </summary>
        private static void CopyMainModelChunked(
            Document doc, Document destDoc, List<ElementId> mainModelElemIds,
            Transform copyTransform,
            List<ElementId> copiedModelIds, List<ElementId> copiedMMIds,
            ref int mmCopied, ref int mmSkipped)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(CopyMainModelChunked)}");

            var chunks = new List<List<ElementId>>();
            for (int c = 0; c < mainModelElemIds.Count; c += 50)
                chunks.Add(mainModelElemIds.Skip(c).Take(50).ToList());

            foreach (var chunk in chunks)
            {
                bool chunkCopied = false;
                using (var t = new Transaction(destDoc, "RDO: Copy MainModel chunk"))
                {
                    t.Start();

                    var fho = t.GetFailureHandlingOptions();
                    fho.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                    fho.SetClearAfterRollback(true);
                    t.SetFailureHandlingOptions(fho);

                    try
                    {
                        var copiedIds = ElementTransformUtils.CopyElements(
                            doc, chunk, destDoc, copyTransform, MakeCopyPasteOptions());
                        if (copiedIds != null && copiedIds.Count > 0)
                        {
                            copiedModelIds.AddRange(copiedIds);
                            copiedMMIds.AddRange(copiedIds);
                            // mmCopied grows by the number of ids Revit returned for the chunk,
                            // not by the number of source ids passed in.
                            mmCopied += copiedIds.Count;
                            chunkCopied = true;
                        }
                        t.Commit();
                    }
                    catch (Exception)
                    {
                        // The exception is swallowed without logging; chunkCopied stays false, so
                        // the chunk falls through to the per-element retry below.
                        t.RollBack();
                    }
                }

                // The retry runs after the chunk's transaction is disposed, since Revit does not
                // allow a second Transaction to start while one is still open on the document.
                if (!chunkCopied)
                    CopyElementsIndividually(doc, destDoc, chunk, copyTransform,
                        copiedModelIds, copiedMMIds, ref mmCopied, ref mmSkipped);
            }
        }

        /// <summary>
        /// Last fallback: each id gets its own transaction, so a failing element is rolled back
        /// alone while the others are kept. Each source id adds exactly one to mmCopied or to
        /// mmSkipped, even if Revit returns several new ids for it; all returned ids still go into
        /// both lists.
        /// </summary>
        private static void CopyElementsIndividually(
            Document doc, Document destDoc, List<ElementId> elementIds,
            Transform copyTransform,
            List<ElementId> copiedModelIds, List<ElementId> copiedMMIds,
            ref int mmCopied, ref int mmSkipped)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(CopyElementsIndividually)}");

            foreach (var eid in elementIds)
            {
                using (var t = new Transaction(destDoc, "RDO: Copy MainModel element"))
                {
                    t.Start();

                    var fho = t.GetFailureHandlingOptions();
                    fho.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                    fho.SetClearAfterRollback(true);
                    t.SetFailureHandlingOptions(fho);

                    bool committed = false;
                    try
                    {
                        var copiedSingle = ElementTransformUtils.CopyElements(
                            doc, new List<ElementId> { eid }, destDoc, copyTransform,
                            MakeCopyPasteOptions());

                        if (copiedSingle != null && copiedSingle.Count > 0)
                        {
                            copiedModelIds.AddRange(copiedSingle);
                            copiedMMIds.AddRange(copiedSingle);
                            mmCopied += 1;
                            committed = true;
                        }
                        else
                        {
                            // A copy that returns nothing counts as skipped and, since committed
                            // stays false, its transaction is rolled back.
                            mmSkipped += 1;
                        }
                    }
                    catch (Exception ex)
                    {
                        mmSkipped += 1;
                        // The source element is looked up only for the log line; if it cannot be
                        // found the type shows as "?".
                        var srcElem = doc.GetElement(eid);
                        Logger.LogWarning($"{LogClassName}.{nameof(CopyElementsIndividually)}: MM element {eid.Value} ({(srcElem?.GetType().Name ?? "?")}) skipped — {ex.Message}");
                    }

                    // Committing only after a non-empty result keeps destDoc free of changes from
                    // failed or empty copies.
                    if (committed)
                        t.Commit();
                    else
                        t.RollBack();
                }
            }
        }

        // Diagnostic helper — logs the bounding-box centroid of the first 3 elements
        // in copiedModelIds so the log can show where the copied geometry actually lands.
        private static void DiagLogCopiedCentroids(Document destDoc, List<ElementId> copiedModelIds, string targetOptionName)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(DiagLogCopiedCentroids)}");

            // Everything sits inside try/catch, so a diagnostic failure only logs a warning and
            // does not interrupt the conversion.
            try
            {
                int logged = 0;
                var parts = new System.Text.StringBuilder();
                foreach (var eid in copiedModelIds)
                {
                    if (logged >= 3) break;
                    var el = destDoc.GetElement(eid);
                    // Unresolvable or invalid ids, and elements with no model bounding box
                    // (get_BoundingBox with a null view), are skipped without counting toward the
                    // three.
                    if (el == null || !el.IsValidObject) continue;
                    var bb = el.get_BoundingBox(null);
                    if (bb == null) continue;
                    // The centroid is the box midpoint in X and Y, printed to one decimal: Min
                    // (10, 20) and Max (30, 60) log cx=20.0 cy=40.0.
                    parts.Append($"  id={eid.Value} cx={(bb.Min.X + bb.Max.X) / 2.0:F1} cy={(bb.Min.Y + bb.Max.Y) / 2.0:F1}");
                    logged++;
                }
                // The label says first 3 even when fewer elements qualified.
                Logger.LogInfo($"{LogClassName}.{nameof(DiagLogCopiedCentroids)}: [{targetOptionName}] copied element centroids (first {3}):{parts}");
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{LogClassName}.{nameof(DiagLogCopiedCentroids)}: [{targetOptionName}] DIAG-D failed — {ex.Message}");
            }
        }

        // ----------------------------------------------------------------
        // T_ComputeCopyTransform
        // ----------------------------------------------------------------
        private static bool ComputeCopyTransform(RdoConvertContext ctx)
        {
            // The steps run in a fixed order: the template scope box must be stored before
            // ComputePlacementSlot reads it, and the Translation that step stores is what
            // BuildCopyTransform reads. A false return leaves a message in
            // ctx.Inputs.Result.FatalError and stops before CopyTransform is set.
            Logger.LogDebug($"{LogClassName}.{nameof(ComputeCopyTransform)}");

            // Step 0: Find any scope box to use as a slot-size template.
            if (!ValidateScopeBoxTemplate(ctx)) return false;

            // Pre-collect destDoc DesignOption elements.
            PreCollectDestDesignOptionElements(ctx);

            // Intersect the two To reference planes
            var xyzTo = ProjectTools.GetIntersect(
                ProjectTools.GetLineFromRefPlane(ctx.Inputs.ToPlane1),
                ProjectTools.GetLineFromRefPlane(ctx.Inputs.ToPlane2));

            // A null intersection is reported as non-intersecting planes; by now the template and
            // the pre-collected ids are already stored in ctx.Transform.
            if (xyzTo == null)
            {
                ctx.Inputs.Result.FatalError = "The two To reference planes do not intersect.";
                Logger.LogWarning($"{LogClassName}.{nameof(ComputeCopyTransform)}: [{ctx.Inputs.TargetOptionName}] FatalError — {ctx.Inputs.Result.FatalError}");
                return false;
            }

            ctx.Transform.XyzTo = xyzTo;

            // Step 4: Compute quadrant slot position (uses template scope box size)
            ComputePlacementSlot(ctx, xyzTo);

            // Step 5: Auto-detect building rotation from source model wall angles
            var rotationAngle = DetectBuildingRotation(ctx);

            // Step 6: Build the content-only copy transform (translation + optional rotation)
            BuildCopyTransform(ctx, xyzTo, rotationAngle);

            return true;
        }

        // Step 0: find any scope box in the _GarbeRen document to use as a slot-size template.
        private static bool ValidateScopeBoxTemplate(RdoConvertContext ctx)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(ValidateScopeBoxTemplate)}");

            // Only existence matters here; whichever scope box GetAnyScopeBox returns supplies the
            // slot width and depth used in ComputePlacementSlot.
            var templateScopeBox = RdoScopeBoxManager.GetAnyScopeBox(ctx.Inputs.DestDoc);

            if (templateScopeBox == null)
            {
                ctx.Inputs.Result.FatalError =
                    "No scope box found in the _GarbeRen document. " +
                    "Please draw one scope box first, then re-run the converter.";
                Logger.LogWarning($"{LogClassName}.{nameof(ValidateScopeBoxTemplate)}: [{ctx.Inputs.TargetOptionName}] FatalError — {ctx.Inputs.Result.FatalError}");
                return false;
            }

            ctx.Transform.TemplateScopeBox = templateScopeBox;
            return true;
        }

        // Pre-collects destDoc elements of the target Design Option (resolved by UniqueId).
        // The collected IDs are stored in ctx.Transform and the
        // corresponding destDoc DO element reference in ctx.Transform.TargetOptInDestEarly.
        private static void PreCollectDestDesignOptionElements(RdoConvertContext ctx)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(PreCollectDestDesignOptionElements)}");

            var destDoc              = ctx.Inputs.DestDoc;
            var targetOption         = ctx.Inputs.TargetOption;
            var targetOptionName     = ctx.Inputs.TargetOptionName;
            var preCollectedDestDoIds = new List<ElementId>();

            // Resolve target option by UniqueId in destDoc.
            Autodesk.Revit.DB.DesignOption targetOptInDestEarly = null!;
            // The option is matched by the source option's UniqueId, so it is found only when
            // destDoc holds a DesignOption with that same UniqueId; otherwise the list stays empty
            // and TargetOptInDestEarly stays null despite the null-forgiving initializer.
            if (destDoc.GetElement(targetOption.UniqueId) is Autodesk.Revit.DB.DesignOption targetOptFound)
            {
                targetOptInDestEarly = targetOptFound;
                // Scans every non-type element and keeps those whose DESIGN_OPTION_ID parameter
                // equals the option's destDoc id; views, base points, elements without a category
                // and annotation categories are skipped before the parameter is read.
                foreach (var v in new FilteredElementCollector(destDoc)
                    .WhereElementIsNotElementType()
                    .ToElements())
                {
                    if (v == null || !v.IsValidObject) continue;
                    if (v is Autodesk.Revit.DB.View) continue;
                    if (v is Autodesk.Revit.DB.BasePoint) continue;
                    if (v.Category == null) continue;
                    if (v.Category.CategoryType == CategoryType.Annotation) continue;
                    var pp = v.get_Parameter(BuiltInParameter.DESIGN_OPTION_ID);
                    if (pp == null) continue;
                    var ai = pp.AsElementId();
                    if (ai != null && ai == targetOptFound.Id)
                        preCollectedDestDoIds.Add(v.Id);
                }
                Logger.LogInfo($"{LogClassName}.{nameof(PreCollectDestDesignOptionElements)}: [{targetOptionName}] Pre-collected {preCollectedDestDoIds.Count} destDoc elements for T_DeleteOriginalDO (option id={targetOptFound.Id.Value})");
            }
            else
            {
                Logger.LogWarning($"{LogClassName}.{nameof(PreCollectDestDesignOptionElements)}: targetOption not found in destDoc by UniqueId at pre-collect — T_DeleteOriginalDO will have 0 elements to delete");
            }

            // Both values are written on either path, so later steps always get a list, possibly
            // empty.
            ctx.Transform.PreCollectedDestDoIds = preCollectedDestDoIds;
            ctx.Transform.TargetOptInDestEarly  = targetOptInDestEarly;
        }

        // Step 4: place the scope box in the Set × Opt grid.
        // Uses the template scope box size for consistent slot widths.
        private static void ComputePlacementSlot(RdoConvertContext ctx, Autodesk.Revit.DB.XYZ xyzTo)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(ComputePlacementSlot)}");

            var targetOptionName = ctx.Inputs.TargetOptionName;
            // The null-forgiving access relies on ValidateScopeBoxTemplate having run first and
            // stored a non-null box.
            var templateScopeBox = ctx.Transform.TemplateScopeBox!;
            var sourceBb         = ctx.ModelCollection.SourceBb;

            // Existing scope box size determines the uniform slot size for ALL scope boxes.
            double rdoSlotW = 100.0, rdoSlotD = 100.0; // defaults if dims unavailable
            // Slot size is the template box's model-space X and Y extent, clamped to at least 1
            // ft; 100 ft each is kept when no bounding box is returned.
            var tplBb = templateScopeBox.get_BoundingBox(null);
            if (tplBb != null)
            {
                rdoSlotW = Math.Max(tplBb.Max.X - tplBb.Min.X, 1.0);
                rdoSlotD = Math.Max(tplBb.Max.Y - tplBb.Min.Y, 1.0);
            }

            // Grid origin and gaps: NaN or out-of-range inputs → use class constants.
            double rdoOriginX = !double.IsNaN(ctx.Inputs.MasterOriginX) ? ctx.Inputs.MasterOriginX : RdoOriginX;
            // The option gap must be positive and the file gap zero or more; NaN or out-of-range
            // values fall back to RdoGap, and a NaN MasterOriginX falls back to RdoOriginX.
            double rdoGapX     = !double.IsNaN(ctx.Inputs.OptionGapFt) && ctx.Inputs.OptionGapFt > 0
                                ? ctx.Inputs.OptionGapFt : RdoGap;
            double rdoGapY     = !double.IsNaN(ctx.Inputs.FileGapFt)   && ctx.Inputs.FileGapFt   >= 0
                                ? ctx.Inputs.FileGapFt : RdoGap;
            Logger.LogInfo(
                $"{LogClassName}.{nameof(ComputePlacementSlot)}: [{targetOptionName}] ScopeBox slot {rdoSlotW:F1}ft x {rdoSlotD:F1}ft + {rdoGapX:F1}ft gap, " +
                $"set={ctx.Inputs.SetIndex} opt={ctx.Inputs.OptionIndex} → " +
                $"centroid target=({rdoOriginX + ctx.Inputs.SetIndex * (rdoSlotW + rdoGapY):F1}, " +
                $"{RdoOriginY - ctx.Inputs.OptionIndex * (rdoSlotD + rdoGapX):F1})");

            // Sets step along X by SetIndex*(slot width + rdoGapY) and options step down Y by
            // OptionIndex*(slot depth + rdoGapX). Example: origin 0, slot 100 x 80, rdoGapY 20,
            // rdoGapX 10, SetIndex 2, OptionIndex 1 gives an X offset of 240 and a Y offset of
            // RdoOriginY - 90 from xyzTo; Z stays at xyzTo.Z.
            var quadrantSlot = new Autodesk.Revit.DB.XYZ(
                xyzTo.X + rdoOriginX + ctx.Inputs.SetIndex * (rdoSlotW + rdoGapY),
                xyzTo.Y + RdoOriginY - ctx.Inputs.OptionIndex * (rdoSlotD + rdoGapX),
                xyzTo.Z);
            ctx.Transform.QuadrantSlot = quadrantSlot;

            // Source bounding box centroid (XY only).
            var sourceCentroid = new Autodesk.Revit.DB.XYZ(
                (sourceBb.Min.X + sourceBb.Max.X) / 2.0,
                (sourceBb.Min.Y + sourceBb.Max.Y) / 2.0,
                0.0);
            ctx.Transform.SourceCentroid = sourceCentroid;

            // Translation = quadrant slot delta (pure XY translation).
            var translation = new Autodesk.Revit.DB.XYZ(
                quadrantSlot.X - xyzTo.X,
                quadrantSlot.Y - xyzTo.Y,
                0.0);
            ctx.Transform.Translation = translation;
        }

        // Step 5: detect the dominant Wall orientation and return it as the rotation angle (radians).
        // Returns 0 if no walls found or orientation is already axis-aligned (0° or 90°).
        private static double DetectBuildingRotation(RdoConvertContext ctx)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(DetectBuildingRotation)}");

            var doc              = ctx.Inputs.Doc;
            var targetOptionName = ctx.Inputs.TargetOptionName;
            var designOptionElemIds = ctx.ModelCollection.DesignOptionElemIds;

            var wallOrientationBuckets = new Dictionary<int, int>(); // degree bucket → count
            // Only walls from the design-option list are sampled, read from the source doc; each
            // wall with a location curve votes once for its end-minus-start direction.
            foreach (var eid in designOptionElemIds)
            {
                var elem = doc.GetElement(eid);
                if (elem is not Wall wall) continue;
                var lc = wall.Location as LocationCurve;
                var curve = lc?.Curve;
                if (curve == null) continue;

                var dir = (curve.GetEndPoint(1) - curve.GetEndPoint(0)).Normalize();
                double angleDeg = Math.Atan2(dir.Y, dir.X) * 180.0 / Math.PI;
                // Atan2 gives (-180, 180]; adding 180 to negatives folds opposite directions
                // together, so a wall along (0,-1) reads as 90°, the same as one along (0,1).
                if (angleDeg < 0) angleDeg += 180;   // normalize to [0, 180)
                if (angleDeg >= 180) angleDeg -= 180;
                // Rounding to the nearest 45° gives 0, 45, 90, 135 or 180, and 180 merges into 0:
                // a direction of (-1, 0.1) is about 174.3°, rounds to 180, so counts as 0.
                // Math.Round uses banker's rounding by default, so exactly 22.5° goes to 0 and
                // 67.5° to 90.
                int bucket = (int)Math.Round(angleDeg / 45.0) * 45;
                if (bucket == 180) bucket = 0;
                if (!wallOrientationBuckets.ContainsKey(bucket)) wallOrientationBuckets[bucket] = 0;
                wallOrientationBuckets[bucket]++;
            }

            if (wallOrientationBuckets.Count > 0)
            {
                // The most populated bucket wins; with equal counts the choice follows the
                // dictionary's enumeration order. Only 45 or 135 leads to a rotation, returned in
                // radians, so 45 becomes about 0.785.
                int dominantAngle = wallOrientationBuckets.OrderByDescending(kv => kv.Value).First().Key;
                if (dominantAngle != 0 && dominantAngle != 90)
                {
                    Logger.LogInfo($"{LogClassName}.{nameof(DetectBuildingRotation)}: [{targetOptionName}] Detected building rotation {dominantAngle}° — applying inverse rotation of {-dominantAngle}°");
                    return dominantAngle * Math.PI / 180.0;
                }
                Logger.LogInfo($"{LogClassName}.{nameof(DetectBuildingRotation)}: [{targetOptionName}] Dominant wall angle {dominantAngle}° — axis-aligned, no rotation needed");
            }

            return 0.0;
        }

        // Step 6: build the content-only copy transform = translation, preceded by an
        // inverse rotation around xyzTo when a building rotation was detected.
        private static void BuildCopyTransform(RdoConvertContext ctx,
            Autodesk.Revit.DB.XYZ xyzTo, double rotationAngle)
        {
            Logger.LogDebug($"{LogClassName}.{nameof(BuildCopyTransform)}");

            var translation = ctx.Transform.Translation;
            Autodesk.Revit.DB.Transform copyTransform;

            // Angles under 0.001 rad are treated as no rotation, which covers the 0.0 returned for
            // axis-aligned or wall-less models.
            if (Math.Abs(rotationAngle) > 0.001)
            {
                // Rotate content around the building intersection origin
                var rotationOrigin = new Autodesk.Revit.DB.XYZ(xyzTo.X, xyzTo.Y, 0.0);
                var rotAxis     = Autodesk.Revit.DB.XYZ.BasisZ;
                var rotation    = Autodesk.Revit.DB.Transform.CreateRotationAtPoint(rotAxis, -rotationAngle, rotationOrigin);
                var translation2 = Autodesk.Revit.DB.Transform.CreateTranslation(translation);
                // In Revit A.Multiply(B) applies B first, so content is rotated by minus the
                // detected angle around xyzTo projected to Z=0 and then shifted by the slot
                // translation; a detected 45° turns content by -45° before it moves.
                copyTransform   = translation2.Multiply(rotation);
            }
            else
            {
                copyTransform = Autodesk.Revit.DB.Transform.CreateTranslation(translation);
            }

            ctx.Transform.CopyTransform = copyTransform;
        }
    }
}
