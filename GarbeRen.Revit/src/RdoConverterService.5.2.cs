/*
 * Builds the scope box and reference plane setup for one design option conversion, and copies
 * missing views into a master document. CopyToPlanes puts the two input To planes into destDoc and
 * records them on ctx.ScopeBox. SetupScopeBoxAndPlanes then copies the template scope box, copies
 * the To planes again as From planes, moves both onto the quadrant slot and renames them, each
 * step in its own committed transaction. The To renames read ctx.ScopeBox, so CopyToPlanes has to
 * run first. EnsureViewsInMaster, ComputeOptionBoundingBox and DetectFacadeWinningPrefix are
 * standalone helpers that work on the documents passed in.
 */
using Autodesk.Revit.DB;
using GarbeRen.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace GarbeRen.Revit;

public partial class RdoConverterService
{
    #region CopyToPlanes
    /// <summary>
    /// Fills ctx.ScopeBox.DestToPlane1 and DestToPlane2 from ctx.Inputs. Either both planes are
    /// reused or both are copied: if only one of the two is found in destDoc by unique id, the copy
    /// path runs for the pair.
    /// </summary>
    private static void CopyToPlanes(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyToPlanes)}");
        Document doc = ctx.Inputs.Doc;
        Document destDoc = ctx.Inputs.DestDoc;
        string targetOptionName = ctx.Inputs.TargetOptionName;
        ReferencePlane toPlane1 = ctx.Inputs.ToPlane1;
        ReferencePlane toPlane2 = ctx.Inputs.ToPlane2;

        // Seeded path: the To planes may already exist in destDoc with the same unique ids.
        // Reuse them as-is; no CopyElements needed.
        ReferencePlane preResolvedTo1 = destDoc.GetElement(toPlane1.UniqueId) as ReferencePlane;
        ReferencePlane preResolvedTo2 = destDoc.GetElement(toPlane2.UniqueId) as ReferencePlane;
        if (preResolvedTo1 != null && preResolvedTo2 != null)
        {
            ctx.ScopeBox.DestToPlane1 = preResolvedTo1;
            ctx.ScopeBox.DestToPlane2 = preResolvedTo2;
            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(CopyToPlanes)}: " +
                        $"[{targetOptionName}] To planes already in destDoc (seeded from same source) — reusing");
        }
        else
        {
            // Genuine fallback: To planes not in destDoc — do the copy here
            using var tA = new Transaction(destDoc, "RDO: Copy To planes from source (To copies)");
            // Attaches RdoSuppressWarningsPreprocessor to the failures processed when tA commits.
            FailureHandlingOptions failOptsA = tA.GetFailureHandlingOptions();
            failOptsA.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            tA.SetFailureHandlingOptions(failOptsA);
            tA.Start();
            try
            {
                var toSourceIds = new List<ElementId> { toPlane1.Id, toPlane2.Id };
                var toCopyIds = ElementTransformUtils.CopyElements(
                    doc, toSourceIds, destDoc, Transform.Identity,
                    MakeCopyPasteOptions());
                // Copies are read back only after the commit; returned ids that do not resolve to
                // a reference plane are skipped below.
                tA.Commit();

                // Classify and store
                if (toCopyIds != null)
                    foreach (ElementId cid in toCopyIds)
                    {
                        if (!(destDoc.GetElement(cid) is ReferencePlane rp)) continue;
                        try
                        {
                            // Classifies each copy by the larger horizontal part of its normal. A
                            // normal of (0.9, 0.1, 0) goes to DestToPlane1, (0, 1, 0) goes to
                            // DestToPlane2, and a tie such as (0.707, 0.707, 0) also goes to
                            // DestToPlane2. If both copies fall the same way, the later one
                            // overwrites the earlier and the other slot keeps its previous value.
                            var n = rp.GetPlane().Normal;
                            if (Math.Abs(n.X) > Math.Abs(n.Y)) ctx.ScopeBox.DestToPlane1 = rp;
                            else ctx.ScopeBox.DestToPlane2 = rp;
                        }
                        catch (Exception dnEx)
                        {
                            // A plane whose geometry can't be read is logged at info level and
                            // left unassigned; the loop continues with the next copy.
                            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(CopyToPlanes)}: " +
                                        $"[{targetOptionName}] Could not classify To plane Id={rp.Id.Value} — {dnEx.Message}");
                        }
                    }

                // Prints "null" for any slot the classification did not fill.
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(CopyToPlanes)}: " +
                            $"[{targetOptionName}] To planes copied to destDoc pre-group — " +
                            $"ToPlane1={ctx.ScopeBox.DestToPlane1?.Id.Value.ToString() ?? "null"} " +
                            $"ToPlane2={ctx.ScopeBox.DestToPlane2?.Id.Value.ToString() ?? "null"}");
            }
            catch (Exception exA)
            {
                // On failure the copy is rolled back and only a warning is logged. DestToPlane1/2
                // may then stay null, which makes ConfigureScopeBoxAndPlanes skip renaming them.
                tA.RollBack();
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(CopyToPlanes)}: " +
                                $"[{targetOptionName}] TxA2b (To plane pre-group copy) failed — {exA.Message}");
            }
        }
    }
    #endregion

    #region SetupScopeBoxAndPlanes
    private static void SetupScopeBoxAndPlanes(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(SetupScopeBoxAndPlanes)}");
        // Reports progress step 3 to the optional callback before any copying starts.
        ctx.Inputs.StepCallback?.Invoke("Copying scope box and planes…", 3);
        // Order matters: positioning and configuring both take the ids returned by the two copy
        // steps, and each step commits its own transaction before the next one starts.
        ElementId newScopeBoxId    = CopyScopeBoxTemplate(ctx);
        List<ElementId> newPlaneIdList = CopyFromPlanes(ctx);
        PositionScopeBoxAndPlanes(ctx, newScopeBoxId, newPlaneIdList);
        ConfigureScopeBoxAndPlanes(ctx, newScopeBoxId, newPlaneIdList);
    }

    /// <summary>
    /// Duplicates ctx.Transform.TemplateScopeBox inside destDoc itself, since source and
    /// destination are the same document. Returns the id of the copy whose category is the scope
    /// box category, or null when there is none. With several matches, the last id in the returned
    /// collection wins.
    /// </summary>
    private static ElementId CopyScopeBoxTemplate(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyScopeBoxTemplate)}");
        Document destDoc = ctx.Inputs.DestDoc;
        Element templateScopeBox = ctx.Transform.TemplateScopeBox;
        ElementId newScopeBoxId = null;

        using (var tB = new Transaction(destDoc, "RDO: Copy scope box template"))
        {
            tB.Start();
            var sbIds = new List<ElementId> { templateScopeBox.Id };
            var sbCopyIds = ElementTransformUtils.CopyElements(
                destDoc, sbIds, destDoc, Transform.Identity,
                MakeCopyPasteOptions());
            tB.Commit();

            if (sbCopyIds != null)
                foreach (ElementId cid in sbCopyIds)
                {
                    Element ce = destDoc.GetElement(cid);
                    if (ce == null) continue;
                    if (ce.Category != null && ce.Category.Id.Value == unchecked((long)BuiltInCategory.OST_VolumeOfInterest))
                        newScopeBoxId = cid;
                }
        }

        return newScopeBoxId;
    }

    /// <summary>
    /// Copies ctx.Inputs.ToPlane1 and ToPlane2 from the source doc a second time, independently of
    /// CopyToPlanes. These copies become the From planes once ConfigureScopeBoxAndPlanes renames
    /// them. Only ids that resolve to reference planes are returned, so the list can hold zero, one
    /// or two entries.
    /// </summary>
    private static List<ElementId> CopyFromPlanes(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyFromPlanes)}");
        Document doc = ctx.Inputs.Doc;
        Document destDoc = ctx.Inputs.DestDoc;
        ReferencePlane toPlane1 = ctx.Inputs.ToPlane1;
        ReferencePlane toPlane2 = ctx.Inputs.ToPlane2;
        var newPlaneIdList = new List<ElementId>();

        using (var tB2 = new Transaction(destDoc, "RDO: Copy To planes from source (From copies)"))
        {
            FailureHandlingOptions failOptsB2 = tB2.GetFailureHandlingOptions();
            failOptsB2.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            tB2.SetFailureHandlingOptions(failOptsB2);
            tB2.Start();
            var toSourceIds = new List<ElementId> { toPlane1.Id, toPlane2.Id };
            var toCopyIds = ElementTransformUtils.CopyElements(
                doc, toSourceIds, destDoc, Transform.Identity,
                MakeCopyPasteOptions());
            tB2.Commit();

            if (toCopyIds != null)
                foreach (ElementId cid in toCopyIds)
                {
                    Element ce = destDoc.GetElement(cid);
                    if (ce != null && ce is ReferencePlane) newPlaneIdList.Add(cid);
                }
        } // end using tB2

        return newPlaneIdList;
    }

    /// <summary>
    /// Moves the new planes and the scope box in XY only, each by its own offset, inside one
    /// transaction. A null scope box id or an empty plane list just skips that move.
    /// </summary>
    private static void PositionScopeBoxAndPlanes(RdoConvertContext ctx,
        ElementId newScopeBoxId, List<ElementId> newPlaneIdList)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(PositionScopeBoxAndPlanes)}");
        Document destDoc = ctx.Inputs.DestDoc;
        Element templateScopeBox = ctx.Transform.TemplateScopeBox;
        XYZ quadrantSlot = ctx.Transform.QuadrantSlot;
        XYZ xyzTo = ctx.Transform.XyzTo;
        XYZ translation = ctx.Transform.Translation;

        using var tC = new Transaction(destDoc, "RDO: Move scope box and planes to quadrant");
        tC.Start();

        // Compute scope box XY translation from its own bbox center (do NOT reuse planeTranslation)
        var sbBB = templateScopeBox.get_BoundingBox(null);
        // The scope box moves so that the XY centre of its bounding box lands on the quadrant
        // slot. For example, bbox min (0, 0) and max (10, 20) give a centre of (5, 10); with slot
        // (100, 50) the move is (95, 40, 0). When the template has no bounding box,
        // ctx.Transform.Translation is used unchanged, including any Z it carries.
        XYZ sbTranslation = translation; // fallback
        if (sbBB != null)
        {
            var sbSrcCenter = new XYZ(
                (sbBB.Min.X + sbBB.Max.X) / 2.0,
                (sbBB.Min.Y + sbBB.Max.Y) / 2.0,
                sbBB.Min.Z);
            sbTranslation = new XYZ(
                quadrantSlot.X - sbSrcCenter.X,
                quadrantSlot.Y - sbSrcCenter.Y,
                0.0);
        }

        // Compute planeTranslation from the To plane position, not the scope box center.
        var planeTranslation = new XYZ(
            quadrantSlot.X - xyzTo.X,
            quadrantSlot.Y - xyzTo.Y,
            0.0);

        // Planes move by the offset from xyzTo to the slot. For example, slot (100, 50) and xyzTo
        // (30, 20) give (70, 30, 0). Both From copies move together by this one vector.
        if (newPlaneIdList.Count > 0)
            ElementTransformUtils.MoveElements(destDoc, newPlaneIdList, planeTranslation);

        if (newScopeBoxId != null)
            ElementTransformUtils.MoveElements(destDoc, new List<ElementId> { newScopeBoxId }, sbTranslation);

        tC.Commit();
    }

    /// <summary>
    /// In one transaction, clears datum associations on the new scope box and publishes it on
    /// ctx.ScopeBox. It then names the From copies and the To planes using safeName. NewScopeBoxId
    /// is stored even when it is null.
    /// </summary>
    private static void ConfigureScopeBoxAndPlanes(RdoConvertContext ctx,
        ElementId newScopeBoxId, List<ElementId> newPlaneIdList)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ConfigureScopeBoxAndPlanes)}");
        Document destDoc = ctx.Inputs.DestDoc;
        string targetOptionName = ctx.Inputs.TargetOptionName;
        string safeName = ctx.Inputs.SafeName;

        using var tD = new Transaction(destDoc, "RDO: Name scope box and rename planes");
        tD.Start();

        if (newScopeBoxId != null)
        {
            RdoScopeBoxManager.ClearDatumAssociations(destDoc, newScopeBoxId);
            ctx.ScopeBox.ScopeBoxElem = destDoc.GetElement(newScopeBoxId);
        }
        ctx.ScopeBox.NewScopeBoxId = newScopeBoxId;

        // Classify From planes by normal and rename per convention
        foreach (ElementId planeId in newPlaneIdList)
        {
            // Ids that no longer resolve to a reference plane, and planes with no plane geometry,
            // are skipped without logging.
            if (!(destDoc.GetElement(planeId) is ReferencePlane rp)) continue;
            Plane pl = rp.GetPlane();
            if (pl == null) continue;
            try
            {
                var normal = pl.Normal;
                // Uses the same split as the To planes. The plane whose normal has the larger X
                // part becomes "RDO From X" and FromPlane1; otherwise it becomes "RDO From Y" and
                // FromPlane2, with a tie going to Y.
                if (Math.Abs(normal.X) > Math.Abs(normal.Y))
                {
                    rp.Name = $"RDO From X - {safeName}";
                    ctx.ScopeBox.FromPlane1 = rp;
                }
                else
                {
                    rp.Name = $"RDO From Y - {safeName}";
                    ctx.ScopeBox.FromPlane2 = rp;
                }
            }
            catch (Exception ex)
            {
                // A failed classification or rename is logged, and the loop moves on to the next
                // plane.
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ConfigureScopeBoxAndPlanes)}: " +
                            $"[{targetOptionName}] Could not classify/rename From plane Id={planeId.Value} — {ex.Message}");
            }
        }

        // Rename To planes using stored references (no ordering dependency on newPlaneIdList)
        if (ctx.ScopeBox.DestToPlane1 != null)
        {
            // Each To rename is tried on its own, so one failure stops neither the other rename
            // nor the commit.
            try { ctx.ScopeBox.DestToPlane1.Name = $"RDO To X - {safeName}"; }
            catch (Exception exTo1NameEx)
            {
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ConfigureScopeBoxAndPlanes)}: " +
                            $"[{targetOptionName}] Could not rename DestToPlane1 to 'RDO To X - {safeName}' — {exTo1NameEx.Message}");
            }
        }
        if (ctx.ScopeBox.DestToPlane2 != null)
        {
            try { ctx.ScopeBox.DestToPlane2.Name = $"RDO To Y - {safeName}"; }
            catch (Exception exTo2NameEx)
            {
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ConfigureScopeBoxAndPlanes)}: " +
                            $"[{targetOptionName}] Could not rename DestToPlane2 to 'RDO To Y - {safeName}' — {exTo2NameEx.Message}");
            }
        }

        tD.Commit();
    }
    #endregion

    #region Public Helpers
    /// <summary>
    /// Builds fresh options on each call, with RdoUseDestinationTypesHandler as the duplicate type
    /// names handler. Every CopyElements call in this file passes one of these.
    /// </summary>
    public static CopyPasteOptions MakeCopyPasteOptions()
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(MakeCopyPasteOptions)}");
        var opts = new CopyPasteOptions();
        opts.SetDuplicateTypeNamesHandler(new RdoUseDestinationTypesHandler());
        return opts;
    }

    /// <summary>
    /// Collects the ids of model elements that belong to targetOption and returns their union
    /// bounding box, or null when nothing matches.
    /// </summary>
    public static BoundingBoxXYZ ComputeOptionBoundingBox(Document doc, DesignOption targetOption)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ComputeOptionBoundingBox)}");
        var optionElemIds = new List<ElementId>();
        foreach (Element el in new FilteredElementCollector(doc).WhereElementIsNotElementType().ToElements())
        {
            // Skips invalid, pinned, view, base point, uncategorized, scope box and annotation
            // elements, plus anything owned by a view, so only unpinned model elements are
            // considered.
            if (el == null || !el.IsValidObject || el.Pinned) continue;
            if (el is View || el is BasePoint) continue;
            if (el.Category == null) continue;
            if (el.Category.Id.Value == unchecked((long)BuiltInCategory.OST_VolumeOfInterest)) continue;
            if (el.Category.CategoryType == CategoryType.Annotation) continue;
            if (el.OwnerViewId != null && el.OwnerViewId != ElementId.InvalidElementId) continue;
            // Reads a built-in parameter by its number. Elements that lack it are skipped, and
            // only those whose element id value equals targetOption.Id are kept.
            Parameter dp = el.get_Parameter((BuiltInParameter)unchecked((long)-1013201));
            if (dp == null) continue;
            ElementId dpVal = dp.AsElementId();
            if (dpVal != null && dpVal != ElementId.InvalidElementId && dpVal == targetOption.Id)
                optionElemIds.Add(el.Id);
        }
        return optionElemIds.Count > 0
            ? RdoScopeBoxManager.ComputeUnionBoundingBox(doc, optionElemIds)
            : null;
    }

    /// <summary>
    /// Ensures every view present in the source doc is also present in the master file.
    /// CopyElements with IDuplicateTypeNamesHandler=UseDestinationTypes is used, and views
    /// whose names already exist in master are skipped, so only net-new views are added.
    /// </summary>
    /// <param name="srcDoc">Source document (contains full view set)</param>
    /// <param name="destDoc">Master document (potentially missing views)</param>
    /// <returns>Number of views copied into master</returns>
    public static int EnsureViewsInMaster(Document srcDoc, Document destDoc)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(EnsureViewsInMaster)}");
        int views_copied = 0;
        // No transaction is started here, so the caller must have one open on destDoc for the
        // copies and parameter edits. Any exception is logged as a warning, and the count assigned
        // so far is returned; that count is 0 unless CopyViewsInBatches had already finished.
        try
        {
            var missingViewIds = GetMissingViews(srcDoc, destDoc);
            if (missingViewIds.Count == 0)
            {
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(EnsureViewsInMaster)}: all source views already present in master (0 to copy)");
                return 0;
            }

            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(EnsureViewsInMaster)}: copying {missingViewIds.Count} missing views from source into master");

            // Copy in batches of 20 to avoid brittle failure modes when a single view
            // refuses to duplicate.
            var allCopiedViewIds = new List<ElementId>();
            views_copied = CopyViewsInBatches(srcDoc, destDoc, missingViewIds, allCopiedViewIds);

            // Runs once over every copied id after all batches, so copied views lose their design
            // option visibility wherever that parameter is writable.
            ClearOptionVisibility(destDoc, allCopiedViewIds);

            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(EnsureViewsInMaster)}: {views_copied} views copied into master");
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(EnsureViewsInMaster)} failed — {ex.Message}");
        }
        return views_copied;
    }

    /// <summary>
    /// Returns the ids of source views that have no counterpart in destDoc by name. A match on
    /// either the exact name or its RdoNamingService.NormaliseViewName form counts as present, and
    /// both comparisons ignore case.
    /// </summary>
    private static List<ElementId> GetMissingViews(Document srcDoc, Document destDoc)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(GetMissingViews)}");
        var destViewNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var destViewNamesNorm = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        // Every destination view, templates included, adds its names; views with empty names are
        // ignored.
        foreach (Autodesk.Revit.DB.View dv in new FilteredElementCollector(destDoc).OfClass(typeof(Autodesk.Revit.DB.View)).Cast<Autodesk.Revit.DB.View>())
        {
            if (dv == null || !dv.IsValidObject) continue;
            string name = dv.Name;
            if (string.IsNullOrEmpty(name)) continue;
            destViewNames.Add(name);
            destViewNamesNorm.Add(RdoNamingService.NormaliseViewName(name));
        }

        var missingViewIds = new List<ElementId>();
        // Templates and unnamed source views are never reported as missing. Source views that
        // share a name are each added, because the list is not deduplicated.
        Action<Autodesk.Revit.DB.View> observerCheck = (Autodesk.Revit.DB.View v) =>
        {
            if (v.IsTemplate) return;
            string vName2 = v.Name;
            if (string.IsNullOrEmpty(vName2)) return;
            if (destViewNames.Contains(vName2)) return;
            if (destViewNamesNorm.Contains(RdoNamingService.NormaliseViewName(vName2))) return;
            missingViewIds.Add(v.Id);
        };

        // Candidates are all plan views plus section-class views of type Elevation or Section;
        // other kinds of view are never copied.
        foreach (Autodesk.Revit.DB.ViewPlan vp in new FilteredElementCollector(srcDoc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>())
        { observerCheck(vp); }
        foreach (ViewSection vs in new FilteredElementCollector(srcDoc).OfClass(typeof(ViewSection)).Cast<ViewSection>())
        {
            if (vs.ViewType == ViewType.Elevation || vs.ViewType == ViewType.Section)
                observerCheck(vs);
        }

        return missingViewIds;
    }

    /// <summary>
    /// Copies missingViewIds in slices of 20, adds each returned id to allCopiedViewIds, and
    /// returns how many ids CopyElements reported. For example, 45 ids give slices starting at 0,
    /// 20 and 40, the last holding 5.
    /// </summary>
    private static int CopyViewsInBatches(Document srcDoc, Document destDoc, List<ElementId> missingViewIds, List<ElementId> allCopiedViewIds)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyViewsInBatches)}");
        int views_copied = 0;
        const int BATCH = 20;
        for (int bi = 0; bi < missingViewIds.Count; bi += BATCH)
        {
            var batch = missingViewIds.Skip(bi).Take(BATCH).ToList();
            try
            {
                var copied = ElementTransformUtils.CopyElements(
                    srcDoc, batch, destDoc, Transform.Identity, MakeCopyPasteOptions());
                if (copied != null)
                {
                    views_copied += copied.Count;
                    allCopiedViewIds.AddRange(copied);
                }
            }
            catch (Exception ex)
            {
                // A slice that throws is retried one id at a time. Any view that still fails is
                // logged by name, or by id when it cannot be found in srcDoc.
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(CopyViewsInBatches)}: batch {bi}-{bi + BATCH} failed — {ex.Message}");
                // Fallback: copy one-by-one so a single failure does not drop the whole batch.
                foreach (ElementId vid in batch)
                {
                    try
                    {
                        var copiedOne = ElementTransformUtils.CopyElements(
                            srcDoc, new List<ElementId> { vid }, destDoc, Transform.Identity, MakeCopyPasteOptions());
                        if (copiedOne != null) { views_copied += copiedOne.Count; allCopiedViewIds.AddRange(copiedOne); }
                    }
                    catch (Exception exOne)
                    {
                        var v = srcDoc.GetElement(vid) as Autodesk.Revit.DB.View;
                        Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(CopyViewsInBatches)}: could not copy view '{(v != null ? v.Name : vid.Value.ToString())}' — {exOne.Message}");
                    }
                }
            }
        }
        return views_copied;
    }

    private static void ClearOptionVisibility(Document destDoc, List<ElementId> copiedViewIds)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ClearOptionVisibility)}");
        // Critical: CopyElements preserves VIEWER_OPTION_VISIBILITY. If any copied view
        // points to a design option that will later be deleted, Revit will cascade-delete
        // those views. Clear the visibility parameter on all newly-copied views.
        int voc_cleared = 0;
        foreach (ElementId vid in copiedViewIds)
        {
            try
            {
                var v = destDoc.GetElement(vid) as Autodesk.Revit.DB.View;
                if (v == null || !v.IsValidObject) continue;
                Parameter voc = v.get_Parameter(unchecked((BuiltInParameter)(-1005001))); // VIEWER_OPTION_VISIBILITY
                // Only a writable parameter holding a valid id is reset to InvalidElementId and
                // counted. An error on one view is logged, and the remaining views are still
                // processed.
                if (voc != null && !voc.IsReadOnly)
                {
                    ElementId cur = voc.AsElementId();
                    if (cur != null && cur != ElementId.InvalidElementId)
                    {
                        voc.Set(ElementId.InvalidElementId);
                        voc_cleared++;
                    }
                }
            }
            catch (Exception exVoc)
            {
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(ClearOptionVisibility)}: could not clear VIEWER_OPTION_VISIBILITY on copied view {vid.Value} — {exVoc.Message}");
            }
        }
        if (voc_cleared > 0) Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ClearOptionVisibility)}: cleared VIEWER_OPTION_VISIBILITY on {voc_cleared} copied views (prevents cascade-delete when DO set is removed)");
    }
    #endregion

    #region Facade Prefix Detection
    /// <summary>
    /// Tries three detection strategies in order and returns the first non-null prefix. If all
    /// three return null, it logs that the option is skipped and returns null.
    /// </summary>
    public static string DetectFacadeWinningPrefix(
        Document doc,
        List<ViewPlan> planViews,
        string targetOptionName,
        Dictionary<string, List<ElementId>> perViewDetailIds,
        string optionNameParamName = null,
        string prefixParamName = null)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DetectFacadeWinningPrefix)}");
        // Matches a leading letter, one or more digits, then an underscore or hyphen, ignoring
        // case: "A12_North" yields "A12_" and "b3-East" yields "b3-", while "12_A" does not match.
        // The same regex is passed to every strategy.
        var alphaPrefix = new Regex(@"^([A-Z]\d+[_\-])", RegexOptions.IgnoreCase);

        // Strategy 1: shared parameters
        string result = DetectBySharedParameters(planViews, targetOptionName, alphaPrefix, optionNameParamName, prefixParamName);
        if (result != null) return result;

        // Strategy 2: view type name
        result = DetectByViewTypeName(doc, planViews, targetOptionName, alphaPrefix);
        if (result != null) return result;

        // Strategy 3: prefix-based detail count (last resort — requires detail element scan)
        result = DetectByPrefixCount(doc, targetOptionName, perViewDetailIds, alphaPrefix);
        if (result != null) return result;

        Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DetectFacadeWinningPrefix)}: [{targetOptionName}] All auto-detect strategies failed — skipping option");
        return null;
    }
    #endregion
}
