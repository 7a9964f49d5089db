/*
 * Copies elements from a source Revit document into a destination document under one shared
 * transform, and builds that transform. Design-option elements are copied in one transaction that
 * rolls back and rethrows on failure. Main-model elements are copied in steps: first one batch,
 * then chunks of 50, then one element at a time, so a bad element costs only itself. Each step
 * appends the new destination ids to caller-owned lists and updates the copied and skipped
 * counters passed by ref. ComputeCopyTransform must run first; it fills ctx.Transform in a fixed
 * order (scope box, pre-collected ids, plane intersection, slot and translation, rotation, final
 * transform) and returns false after setting FatalError when a prerequisite is missing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public partial class RdoConverterService
{
    // Copies design-option elements from source doc → destDoc and catalogs them
    private static void CopyDesignOptionElements(
        Document doc, Document destDoc,
        List<ElementId> designOptionElemIds, Transform copyTransform,
        string targetOptionName, List<ElementId> copiedModelIds)
    {
        const string MethodName = "CopyDesignOptionElements";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        // An empty list returns before any transaction is opened, so destDoc gets no empty
        // transaction.
        if (designOptionElemIds.Count == 0)
        {
            return;
        }

        using (var tempDstCopy = new Transaction(destDoc, "RDO: Copy DesignOption elements from source"))
        {
            tempDstCopy.Start();
            FailureHandlingOptions dstOpts = tempDstCopy.GetFailureHandlingOptions();
            // Every copy transaction in this file installs the same preprocessor and clears
            // failures after rollback, so a rolled-back copy leaves no pending failure messages
            // behind.
            dstOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            dstOpts.SetClearAfterRollback(clear: true);
            tempDstCopy.SetFailureHandlingOptions(dstOpts);

            try
            {
                // The returned ids are the new elements in destDoc, already moved by
                // copyTransform; they are not the source ids.
                ICollection<ElementId> dstCopiedIds = ElementTransformUtils.CopyElements(doc, designOptionElemIds, destDoc, copyTransform, MakeCopyPasteOptions());

                if (dstCopiedIds != null)
                {
                    copiedModelIds.AddRange(dstCopiedIds);
                }

                // A null result is logged as 0 copied rather than throwing.
                Logger.LogInfo($"{ClassName}.{MethodName}: [{targetOptionName}] {(dstCopiedIds != null ? dstCopiedIds.Count : 0)} elements copied");
            }
            catch (Exception dstEx)
            {
                // SetProjectError and ClearProjectError set and reset the Visual Basic runtime
                // error state around the handler; they do not change the exception.
                ProjectData.SetProjectError(dstEx);
                Exception ex = dstEx;

                Logger.LogWarning($"{ClassName}.{MethodName}: DesignOption copy failed — {ex.Message}");

                ProjectData.ClearProjectError();
                // The transaction is rolled back before rethrowing, so the caller sees the
                // original exception and destDoc keeps none of this copy.
                tempDstCopy.RollBack();
                throw;
            }

            // Commits only when the copy did not throw; a failed copy is rolled back and rethrown.
            tempDstCopy.Commit();
        }
    }

    // Copies MainModel elements → destDoc with batch-then-chunk-then-individual fallback
    private static void CopyMainModelElements(
        Document doc, Document destDoc,
        List<ElementId> mainModelElemIds, Transform copyTransform,
        string targetOptionName,
        List<ElementId> copiedModelIds, List<ElementId> copiedMMIds,
        ref int mmCopied, ref int mmSkipped)
    {
        const string MethodName = "CopyMainModelElements";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        if (mainModelElemIds.Count == 0)
        {
            return;
        }

        // 1. Try a single batch copy first
        bool batchSucceeded = TryCopyBatch(
            doc, destDoc, mainModelElemIds, copyTransform,
            "RDO: Copy MainModel elements (batch)",
            copiedModelIds, copiedMMIds, ref mmCopied);

        // 2. If the batch failed, try small chunks to isolate the offending element(s)
        if (!batchSucceeded)
        {
            // Reached when the batch threw or returned no ids; in both cases the batch transaction
            // has already been committed empty or rolled back, so nothing is copied twice.
            CopyMainModelChunked(
                doc, destDoc, mainModelElemIds, copyTransform,
                copiedModelIds, copiedMMIds, ref mmCopied, ref mmSkipped);
        }

        // Batch and chunk counts are numbers of returned destination ids, while the individual
        // path counts source elements, so copied plus skipped need not equal the attempted count.
        Logger.LogInfo($"{ClassName}.{MethodName}: [{targetOptionName}] {mmCopied} copied, {mmSkipped} skipped out of {mainModelElemIds.Count} attempted");
    }

    // Attempts a single batch copy; returns true if at least one element was copied
    private static bool TryCopyBatch(
        Document doc, Document destDoc,
        List<ElementId> elementIds, Transform copyTransform,
        string transactionName,
        List<ElementId> copiedModelIds, List<ElementId> copiedMMIds,
        ref int mmCopied)
    {
        const string MethodName = "TryCopyBatch";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        using (var tempDstCopy = new Transaction(destDoc, transactionName))
        {
            tempDstCopy.Start();
            FailureHandlingOptions dstOpts = tempDstCopy.GetFailureHandlingOptions();
            dstOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            dstOpts.SetClearAfterRollback(clear: true);
            tempDstCopy.SetFailureHandlingOptions(dstOpts);

            try
            {
                ICollection<ElementId> dstCopiedIds = ElementTransformUtils.CopyElements(doc, elementIds, destDoc, copyTransform, MakeCopyPasteOptions());

                // Only a non-empty result counts as success; the ids go to both output lists
                // before the commit.
                if (dstCopiedIds != null && dstCopiedIds.Count > 0)
                {
                    copiedModelIds.AddRange(dstCopiedIds);
                    copiedMMIds.AddRange(dstCopiedIds);
                    mmCopied = dstCopiedIds.Count;
                    tempDstCopy.Commit();
                    return true;
                }

                // Nothing copied but no exception — treat as failure so we fall through to chunks
                tempDstCopy.Commit();
                return false;
            }
            catch (Exception dstEx)
            {
                ProjectData.SetProjectError(dstEx);
                Exception ex = dstEx;

                Logger.LogWarning($"{ClassName}.{MethodName}: batch copy failed — {ex.Message}. Falling back to chunked copy.");

                // Rolling back here discards any partial copy from the failed batch before the
                // chunked fallback starts.
                tempDstCopy.RollBack();

                ProjectData.ClearProjectError();
                return false;
            }
        }
    }

    // Copies MainModel elements chunk-by-chunk (50 at a time); falls back to individual copies on chunk failure
    private static void CopyMainModelChunked(
        Document doc, Document destDoc,
        List<ElementId> mainModelElemIds, Transform copyTransform,
        List<ElementId> copiedModelIds, List<ElementId> copiedMMIds,
        ref int mmCopied, ref int mmSkipped)
    {
        const string MethodName = "CopyMainModelChunked";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        const int chunkSize = 50;
        List<List<ElementId>> chunks = new List<List<ElementId>>();
        // The index advances by chunkSize under checked arithmetic; for 120 ids, i is 0, 50 and
        // 100, giving chunks of 50, 50 and 20.
        for (int i = 0; i < mainModelElemIds.Count; i = checked(i + chunkSize))
        {
            chunks.Add(mainModelElemIds.Skip(i).Take(chunkSize).ToList());
        }

        foreach (List<ElementId> chunk in chunks)
        {
            // Stays false both when the copy throws and when it returns no ids; either way the
            // whole chunk is retried one element at a time.
            bool chunkSucceeded = false;

            using (var tempDstCopy = new Transaction(destDoc, "RDO: Copy MainModel chunk"))
            {
                tempDstCopy.Start();

                FailureHandlingOptions dstOpts = tempDstCopy.GetFailureHandlingOptions();
                dstOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                dstOpts.SetClearAfterRollback(clear: true);
                tempDstCopy.SetFailureHandlingOptions(dstOpts);

                try
                {
                    ICollection<ElementId> dstCopiedIds = ElementTransformUtils.CopyElements(doc, chunk, destDoc, copyTransform, MakeCopyPasteOptions());
                    if (dstCopiedIds != null && dstCopiedIds.Count > 0)
                    {
                        copiedModelIds.AddRange(dstCopiedIds);
                        copiedMMIds.AddRange(dstCopiedIds);
                        mmCopied = checked(mmCopied + dstCopiedIds.Count);
                        chunkSucceeded = true;
                    }

                    // An empty result is still committed; nothing was added, so the individual
                    // retry cannot create duplicates.
                    tempDstCopy.Commit();
                }
                catch (Exception dstEx)
                {
                    // The chunk exception is swallowed without logging; the per-element pass below
                    // logs each element that fails.
                    ProjectData.SetProjectError(dstEx);
                    tempDstCopy.RollBack();
                    ProjectData.ClearProjectError();
                }
            }

            // If the chunk failed, fall back to copying its elements one at a time
            if (!chunkSucceeded)
            {
                // Runs once per failed chunk, so at most 50 single-element transactions are opened
                // for it.
                CopyElementsIndividually(
                    doc, destDoc, chunk, copyTransform,
                    copiedModelIds, copiedMMIds,
                    ref mmCopied, ref mmSkipped);
            }
        }
    }

    // Copies elements one at a time to isolate which ones cause failures
    private static void CopyElementsIndividually(
        Document doc, Document destDoc,
        List<ElementId> elementIds, Transform copyTransform,
        List<ElementId> copiedModelIds, List<ElementId> copiedMMIds,
        ref int mmCopied, ref int mmSkipped)
    {
        const string MethodName = "CopyElementsIndividually";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        foreach (ElementId singleId in elementIds)
        {
            using (var tempDstCopy = new Transaction(destDoc, "RDO: Copy MainModel element"))
            {
                tempDstCopy.Start();
                FailureHandlingOptions dstOpts = tempDstCopy.GetFailureHandlingOptions();
                dstOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                dstOpts.SetClearAfterRollback(clear: true);
                tempDstCopy.SetFailureHandlingOptions(dstOpts);

                // Decides at the end whether this element's transaction is committed or rolled
                // back.
                bool succeeded = false;

                try
                {
                    ICollection<ElementId> singleResult = ElementTransformUtils.CopyElements(
                        doc, new List<ElementId> { singleId }, destDoc, copyTransform, MakeCopyPasteOptions());

                    if (singleResult != null && singleResult.Count > 0)
                    {
                        copiedModelIds.AddRange(singleResult);
                        copiedMMIds.AddRange(singleResult);
                        // Adds exactly 1 per source element, even if the copy returned more than
                        // one destination id.
                        mmCopied = checked(mmCopied + 1);
                        succeeded = true;
                    }
                    else
                    {
                        // An empty result without an exception still counts as a skip.
                        mmSkipped = checked(mmSkipped + 1);
                    }
                }
                catch (Exception dstEx)
                {
                    ProjectData.SetProjectError(dstEx);
                    Exception ex = dstEx;

                    mmSkipped = checked(mmSkipped + 1);

                    // The source element is looked up only to put its type name in the log; "?" is
                    // printed when doc no longer has it.
                    Element failedElem = doc.GetElement(singleId);

                    Logger.LogWarning($"{ClassName}.{MethodName}: MM element {singleId.Value} ({(failedElem != null ? failedElem.GetType().Name : "?")}) skipped — {ex.Message}");

                    ProjectData.ClearProjectError();
                }

                // A failed or empty single copy is rolled back, so destDoc keeps only elements
                // that were recorded in the lists.
                if (succeeded)
                {
                    tempDstCopy.Commit();
                }
                else
                {
                    tempDstCopy.RollBack();
                }
            }
        }
    }

    // Diagnostic — logs centroids of first 3 copied elements in destDoc
    private static void DiagLogCopiedCentroids(Document destDoc, List<ElementId> copiedModelIds, string targetOptionName)
    {
        const string MethodName = "DiagLogCopiedCentroids";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        try
        {
            int diagLoggedCount = 0;
            System.Text.StringBuilder diagCentroids = new System.Text.StringBuilder();
            foreach (ElementId diagId in copiedModelIds)
            {
                // Elements that are invalid or have no bounding box are skipped without counting,
                // so more than three ids may be read to find three usable ones.
                if (diagLoggedCount >= 3) break;
                Element diagElem = destDoc.GetElement(diagId);
                if (diagElem == null || !diagElem.IsValidObject) continue;
                // Passing null asks for the model bounding box rather than one tied to a view.
                BoundingBoxXYZ diagBb = diagElem.get_BoundingBox(null);
                if (diagBb == null) continue;
                // The centroid is the XY midpoint of the box; for Min.X 10 and Max.X 30, cx is
                // 20.0.
                diagCentroids.Append($"  id={diagId.Value} cx={((diagBb.Min.X + diagBb.Max.X) / 2.0):F1} cy={((diagBb.Min.Y + diagBb.Max.Y) / 2.0):F1}");
                diagLoggedCount = checked(diagLoggedCount + 1);
            }
            Logger.LogInfo($"{ClassName}.{MethodName}: [{targetOptionName}] copied element centroids (first 3):{diagCentroids}");
        }
        catch (Exception diagEx)
        {
            // Any failure is logged as a warning and not rethrown, so this diagnostic never stops
            // the conversion.
            ProjectData.SetProjectError(diagEx);
            Logger.LogWarning($"{ClassName}.{MethodName}: [{targetOptionName}] DIAG-D failed — {diagEx.Message}");
            ProjectData.ClearProjectError();
        }
    }

    // Validates scope box template, pre-collects destDoc DO elements for deletion, then builds the copy transform from the 2 To ref planes
    private static bool ComputeCopyTransform(RdoConvertContext ctx)
    {
        const string MethodName = "ComputeCopyTransform";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        // The scope box check runs first because ComputePlacementSlot reads
        // ctx.Transform.TemplateScopeBox, which only this step sets.
        if (!ValidateScopeBoxTemplate(ctx)) return false;

        // Runs before the intersection check, so the pre-collected ids are stored even when the
        // planes turn out not to intersect.
        PreCollectDestDesignOptionElements(ctx);

        Line toLine1 = ProjectTools.GetLineFromRefPlane(ctx.Inputs.ToPlane1);
        Line toLine2 = ProjectTools.GetLineFromRefPlane(ctx.Inputs.ToPlane2);
        // A null intersection, such as from two parallel planes, stops the conversion with a
        // FatalError.
        XYZ xyzTo = ProjectTools.GetIntersect(toLine1, toLine2);
        
        if (xyzTo == null)
        {
            ctx.Inputs.Result.FatalError = "The two To reference planes do not intersect.";

            Logger.LogWarning($"{ClassName}.{MethodName}: [{ctx.Inputs.TargetOptionName}] FatalError — {ctx.Inputs.Result.FatalError}");

            return false;
        }

        ctx.Transform.XyzTo = xyzTo;

        // Must run before BuildCopyTransform, which reads the ctx.Transform.Translation this step
        // writes.
        ComputePlacementSlot(ctx, xyzTo);

        double rotationAngle = DetectBuildingRotation(ctx);

        BuildCopyTransform(ctx, xyzTo, rotationAngle);

        return true;
    }

    // Returns false and sets FatalError if the template scope box is missing
    private static bool ValidateScopeBoxTemplate(RdoConvertContext ctx)
    {
        const string MethodName = "ValidateScopeBoxTemplate";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        // Called with null for its two other arguments; a null result is the only case treated as
        // failure.
        Element templateScopeBox = RdoScopeBoxManager.GetAnyScopeBox(ctx.Inputs.DestDoc, null, null);
        
        if (templateScopeBox == null)
        {
            ctx.Inputs.Result.FatalError = "No scope box found in the _GarbeRen document. Please draw one scope box first, then re-run the converter.";

            Logger.LogWarning($"{ClassName}.{MethodName}: [{ctx.Inputs.TargetOptionName}] FatalError — {ctx.Inputs.Result.FatalError}");

            return false;
        }
        
        // Stored so ComputePlacementSlot can size the placement grid from this box.
        ctx.Transform.TemplateScopeBox = templateScopeBox;
        return true;
    }

    // Pre-collects destDoc DO elements now so T_DeleteOriginalDO always has targets, even if the DO copy failed
    private static void PreCollectDestDesignOptionElements(RdoConvertContext ctx)
    {
        const string MethodName = "PreCollectDestDesignOptionElements";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        Document doc = ctx.Inputs.DestDoc;
        DesignOption targetOption = ctx.Inputs.TargetOption;
        string targetOptionName = ctx.Inputs.TargetOptionName;

        List<ElementId> preCollectedDestDoIds = new List<ElementId>();
        // The destination option is found by the source option's UniqueId; if destDoc has no
        // element with that id, the list stays empty.
        DesignOption targetOptInDestEarly = doc.GetElement(targetOption.UniqueId) as DesignOption;
        if (targetOptInDestEarly != null)
        {
            IEnumerator<Element> preCollectEnum = default;
            try
            {
                // Scans all non-type elements in destDoc; the enumerator is disposed in finally as
                // a foreach would do.
                preCollectEnum = new FilteredElementCollector(doc).WhereElementIsNotElementType().ToElements().GetEnumerator();
                while (preCollectEnum.MoveNext())
                {
                    Element pe = preCollectEnum.Current;
                    if (pe == null || !pe.IsValidObject) continue;
                    if (pe is View) continue;
                    if (pe is BasePoint) continue;
                    // Views, base points, uncategorized elements and annotation elements are never
                    // collected, whatever option they belong to.
                    if (pe.Category == null) continue;
                    if (pe.Category.CategoryType == CategoryType.Annotation) continue;
                    Parameter daParam = pe.get_Parameter(BuiltInParameter.DESIGN_OPTION_ID);
                    if (daParam == null) continue;
                    ElementId daId = daParam.AsElementId();
                    // Only elements whose DESIGN_OPTION_ID equals the destination option's Id are
                    // kept.
                    if (daId != null && daId == targetOptInDestEarly.Id)
                        preCollectedDestDoIds.Add(pe.Id);
                }
            }
            finally
            {
                if (preCollectEnum != null) preCollectEnum.Dispose();
            }
            Logger.LogInfo($"{ClassName}.{MethodName}: [{targetOptionName}] Pre-collected {preCollectedDestDoIds.Count} destDoc elements for T_DeleteOriginalDO (option id={targetOptInDestEarly.Id.Value})");
        }
        else
        {
            Logger.LogWarning($"{ClassName}.{MethodName}: targetOption not found in destDoc by UniqueId at pre-collect — T_DeleteOriginalDO will have 0 elements to delete");
        }

        // Both values are stored even when the list is empty or the option is null, so later steps
        // can rely on them being set.
        ctx.Transform.PreCollectedDestDoIds = preCollectedDestDoIds;
        ctx.Transform.TargetOptInDestEarly = targetOptInDestEarly;
    }

    // Computes the grid slot and positional translation, writes both to ctx
    private static void ComputePlacementSlot(RdoConvertContext ctx, XYZ xyzTo)
    {
        const string MethodName = "ComputePlacementSlot";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        string targetOptionName = ctx.Inputs.TargetOptionName;
        Element templateScopeBox = ctx.Transform.TemplateScopeBox;
        BoundingBoxXYZ sourceBb = ctx.ModelCollection.SourceBb;

        // Without a bounding box the slot defaults to 100 by 100; otherwise each side is clamped
        // to at least 1.
        double scopeBoxWidth  = 100.0;
        double scopeBoxHeight = 100.0;
        BoundingBoxXYZ sbBb0 = templateScopeBox.get_BoundingBox(null);
        if (sbBb0 != null)
        {
            scopeBoxWidth  = Math.Max(sbBb0.Max.X - sbBb0.Min.X, 1.0);
            scopeBoxHeight = Math.Max(sbBb0.Max.Y - sbBb0.Min.Y, 1.0);
        }

        // Resolved placement parameters (NaN → default).
        double masterOriginX = !double.IsNaN(ctx.Inputs.MasterOriginX) ? ctx.Inputs.MasterOriginX : RdoOriginX;
        double optionGap     = (!double.IsNaN(ctx.Inputs.OptionGapFt) && ctx.Inputs.OptionGapFt > 0) ? ctx.Inputs.OptionGapFt : RdoGap;
        double fileGap       = (!double.IsNaN(ctx.Inputs.FileGapFt)   && ctx.Inputs.FileGapFt   >= 0) ? ctx.Inputs.FileGapFt : RdoGap;

        Logger.LogInfo(
            $"{ClassName}.{MethodName}: [{targetOptionName}] ScopeBox slot {scopeBoxWidth:F1}ft x {scopeBoxHeight:F1}ft + {optionGap:F1}ft gap, " +
            $"set={ctx.Inputs.SetIndex} opt={ctx.Inputs.OptionIndex} → " +
            $"centroid target=({masterOriginX + ctx.Inputs.SetIndex * (scopeBoxWidth  + fileGap):F1}, " +
            $"{RdoOriginY - ctx.Inputs.OptionIndex * (scopeBoxHeight + optionGap):F1})");

        // Place content slot near xyzTo (ref plane intersection)
        XYZ quadrantSlot = new XYZ(
            xyzTo.X + masterOriginX + ctx.Inputs.SetIndex * (scopeBoxWidth  + fileGap),
            xyzTo.Y + RdoOriginY    - ctx.Inputs.OptionIndex * (scopeBoxHeight + optionGap),
            xyzTo.Z);

        ctx.Transform.QuadrantSlot = quadrantSlot;

        // Translation = quadrantSlot - xyzTo (simple XY shift, no Z delta)
        XYZ sourceCentroid = new XYZ((sourceBb.Min.X + sourceBb.Max.X) / 2.0, (sourceBb.Min.Y + sourceBb.Max.Y) / 2.0, 0.0);
        ctx.Transform.SourceCentroid = sourceCentroid;
        // xyzTo cancels out, so the translation equals the slot offset alone, with no Z change.
        XYZ translation = new XYZ(quadrantSlot.X - xyzTo.X, quadrantSlot.Y - xyzTo.Y, 0.0);
        ctx.Transform.Translation = translation;
    }

    // Iterates the walls among the design-option elements to find the dominant building axis angle.
    // Returns the dominant angle in radians when it is off-axis (not 0 or 90), otherwise 0.
    private static double DetectBuildingRotation(RdoConvertContext ctx)
    {
        const string MethodName = "DetectBuildingRotation";
        Logger.LogDebug($"{ClassName}.{MethodName}");
        double rotationAngle;

        Document doc = ctx.Inputs.Doc;
        string targetOptionName = ctx.Inputs.TargetOptionName;
        List<ElementId> designOptionElemIds = ctx.ModelCollection.DesignOptionElemIds;

        // Histogram of wall angles. Key = angle bucket (0, 45, 90, 135), Value = count of walls in that bucket.
        Dictionary<int, int> angleHistogram = new Dictionary<int, int>();
        // Walls are read from the source document, because these ids belong to doc and not to
        // destDoc.
        foreach (ElementId wallId in designOptionElemIds)
        {
            Element wallElem = doc.GetElement(wallId);
            if (!(wallElem is Wall wall)) continue;
            if (!(wall.Location is LocationCurve wallLine)) continue;
            Curve curve = wallLine.Curve;
            if (curve == null) continue;

            // Wall direction angle — quantise to nearest 45°
            XYZ v = (curve.GetEndPoint(1) - curve.GetEndPoint(0)).Normalize();
            double angleDeg = Math.Atan2(v.Y, v.X) * (180.0 / Math.PI);
            // Folding into [0, 180) puts a wall and its reverse in the same bucket; from (0,0) to
            // (-1,-1), atan2 gives -135, which becomes 45.
            if (angleDeg < 0) angleDeg += 180.0;
            if (angleDeg >= 180.0) angleDeg -= 180.0;
            // Math.Round rounds halves to even by default, so 22.5 goes to bucket 0 and 67.5 to
            // bucket 90; 170 rounds to 180, which the next line maps back to 0.
            int bucket = checked((int)Math.Round(angleDeg / 45.0) * 45);
            if (bucket >= 180) bucket = checked(bucket - 180);
            if (!angleHistogram.ContainsKey(bucket)) angleHistogram[bucket] = 0;
            angleHistogram[bucket] = checked(angleHistogram[bucket] + 1);
        }

        // If no walls, no rotation needed
        if (angleHistogram.Count > 0)
        {
            // If the most common wall angle is not 0 or 90, we have a rotated building
            int dominantAngle = angleHistogram.OrderByDescending((KeyValuePair<int, int> kv) => kv.Value).First().Key;
            // Only the 45 and 135 buckets trigger a rotation, so the result is 0, π/4 or 3π/4
            // radians.
            if (dominantAngle != 0 && dominantAngle != 90)
            {
                Logger.LogInfo($"{ClassName}.{MethodName}: [{targetOptionName}] Detected building rotation {dominantAngle}° — applying inverse rotation of {checked(0 - dominantAngle)}°");
                rotationAngle = dominantAngle * (Math.PI / 180.0);
            }
            else
            {
                Logger.LogInfo($"{ClassName}.{MethodName}: [{targetOptionName}] Dominant wall angle {dominantAngle}° — axis-aligned, no rotation needed");
                rotationAngle = 0.0;
            }
        }
        else
        {
            rotationAngle = 0.0;
        }

        return rotationAngle;
    }

    // Composes translation + optional rotation around xyzTo into a single Transform and writes it to ctx
    private static void BuildCopyTransform(RdoConvertContext ctx, XYZ xyzTo, double rotationAngle)
    {
        const string MethodName = "BuildCopyTransform";
        Logger.LogDebug($"{ClassName}.{MethodName}");

        XYZ translation = ctx.Transform.Translation;

        Autodesk.Revit.DB.Transform copyTransform;
        // Angles at or below 0.001 radians are treated as zero, giving a pure translation.
        if (Math.Abs(rotationAngle) > 0.001)
        {
            XYZ rotCenter = new XYZ(xyzTo.X, xyzTo.Y, 0.0);
            XYZ rotAxis = XYZ.BasisZ;
            // The rotation is by the negative of the detected angle about a vertical axis through
            // xyzTo, which undoes the building's tilt.
            Autodesk.Revit.DB.Transform rotationTransform = Autodesk.Revit.DB.Transform.CreateRotationAtPoint(rotAxis, -rotationAngle, rotCenter);
            Autodesk.Revit.DB.Transform translationTransform = Autodesk.Revit.DB.Transform.CreateTranslation(translation);
            // Multiply applies the rotation first and then the translation, so the point at xyzTo
            // stays fixed while rotating and then lands on the quadrant slot's XY.
            copyTransform = translationTransform.Multiply(rotationTransform);
        }
        else
        {
            copyTransform = Autodesk.Revit.DB.Transform.CreateTranslation(translation);
        }

        ctx.Transform.CopyTransform = copyTransform;
    }
}
