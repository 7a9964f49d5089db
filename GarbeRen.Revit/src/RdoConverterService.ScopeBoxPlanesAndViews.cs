using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;

namespace GarbeRen.Revit;

/// <summary>
/// Stateless per-option conversion orchestrator for Revit Document Optioning (RDO).
/// Fields of type Autodesk.Revit.DB.Document are never persisted.
/// All methods accept a fresh doc handle on each call.
/// </summary>
public partial class RdoConverterService
{
    // ── Phase 2.6 — stateless per-option conversion ───────────────────────────

    /// <summary>
    /// TxA2b: copy To-reference planes from source doc into destination doc.
    /// Must run BEFORE the destination plan view is created (Pitfall 12 — document regeneration).
    /// </summary>
    private static void CopyToPlanes(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyToPlanes)}");

        var srcDoc = ctx.Inputs.Doc;
        var destDoc = ctx.Inputs.DestDoc;
        var optionName = ctx.Inputs.TargetOptionName;
        var toP1 = ctx.Inputs.ToPlane1;
        var toP2 = ctx.Inputs.ToPlane2;

        // Skip if the seed clone (master-copy of source) already contains the To-planes (Bug J):
        // MasterCopyService clone 2 preserves source element Ids, so if the seed was cloned from
        // the same source doc the RDO source-pin picked from, GetElement returns non-null here.
        // Re-copying via TxA2b would allocate new Ids and cascade to the plan view; both repros.
        var copiedP1 = destDoc.GetElement(toP1.UniqueId) as ReferencePlane;
        var copiedP2 = destDoc.GetElement(toP2.UniqueId) as ReferencePlane;
        if (copiedP1 is not null && copiedP2 is not null)
        {
            ctx.ScopeBox.DestToPlane1 = copiedP1;
            ctx.ScopeBox.DestToPlane2 = copiedP2;
            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(CopyToPlanes)}: [{optionName}] To planes already in destDoc (seeded from same source) — reusing");
            return;
        }

        // This step must finish before the destination plan view is created, so the plan view is
        // built against the final plane Ids.
        using var txA2b = new Transaction(destDoc, "RDO: Copy To planes from source (To copies)");
        var failOpts = txA2b.GetFailureHandlingOptions();
        failOpts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
        txA2b.SetFailureHandlingOptions(failOpts);
        txA2b.Start();
        try
        {
            var idsB = new List<ElementId> { toP1.Id, toP2.Id };
            // Transform.Identity leaves the To copies at their source coordinates. The later move
            // step only shifts the From copies and the scope box, so these stay where they are.
            var copiedIdsB = ElementTransformUtils.CopyElements(srcDoc, idsB, destDoc, Transform.Identity, MakeCopyPasteOptions());
            // Commit comes first so the copies can be read as committed elements while they are
            // classified.
            txA2b.Commit();

            // Classify each copy by plane normal (same axis logic as earlier step).
            if (copiedIdsB is not null)
            {
                foreach (var cid in copiedIdsB)
                {
                    if (destDoc.GetElement(cid) is not ReferencePlane rp) continue;
                    try
                    {
                        var n = rp.GetPlane().Normal;
                        // A normal mostly along X fills slot 1. Everything else, including an
                        // exact tie, fills slot 2. For example, normal (0.6, 0.8, 0) goes to slot
                        // 2. If both copies fall on the same axis, the later one overwrites the
                        // earlier and the other slot keeps its old value.
                        if (Math.Abs(n.X) > Math.Abs(n.Y))
                            ctx.ScopeBox.DestToPlane1 = rp;   // Normal ≈ X axis
                        else
                            ctx.ScopeBox.DestToPlane2 = rp;   // Normal ≈ Y axis
                    }
                    catch (Exception exT2Plane)
                    {
                        Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(CopyToPlanes)}: [{optionName}] Could not classify To plane Id={rp.Id.Value} — {exT2Plane.Message}");
                    }
                }
            }

            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(CopyToPlanes)}: [{optionName}] To planes copied to destDoc pre-group — ToPlane1={ctx.ScopeBox.DestToPlane1?.Id.Value.ToString() ?? "null"} ToPlane2={ctx.ScopeBox.DestToPlane2?.Id.Value.ToString() ?? "null"}");
        }
        catch (Exception ex)
        {
            txA2b.RollBack();
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(CopyToPlanes)}: [{optionName}] TxA2b (To plane pre-group copy) failed — {ex.Message}");
        }
    }

    /// <summary>
    /// Steps 3: copy scope box + From planes + positioning + configuration.
    /// </summary>
    private static void SetupScopeBoxAndPlanes(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(SetupScopeBoxAndPlanes)}");

        // The progress callback receives step index 3 for this whole phase.
        ctx.Inputs.StepCallback?.Invoke("Copying scope box and planes…", 3);

        // TxA3: copy scope box template.
        var newScopeBoxId = CopyScopeBoxTemplate(ctx);

        // TxA5: copy From planes from source doc.
        var newPlaneIdList = CopyFromPlanes(ctx);

        // TxA_Move: translate From planes and scope box into the quadrant slot before naming.
        PositionScopeBoxAndPlanes(ctx, newScopeBoxId, newPlaneIdList);

        // TxB: name scope box and rename From/To planes.
        ConfigureScopeBoxAndPlanes(ctx, newScopeBoxId, newPlaneIdList);
    }

    /// <summary>
    /// TxA3: copy scope box template from source doc and return the new element Id.
    /// </summary>
    private static ElementId? CopyScopeBoxTemplate(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyScopeBoxTemplate)}");

        var destDoc = ctx.Inputs.DestDoc;
        var templateScopeBox = ctx.Transform.TemplateScopeBox;

        ElementId? newScopeBoxId = null;

        using var txA3 = new Transaction(destDoc, "RDO: Copy scope box template");
        txA3.Start();

        var idsA3 = new List<ElementId> { templateScopeBox.Id };
        // Source and destination are both destDoc, so the template scope box must already live in
        // the stage doc. The identity copy lands exactly on top of the template.
        var copiedIdsA3 = ElementTransformUtils.CopyElements(destDoc, idsA3, destDoc, Transform.Identity, MakeCopyPasteOptions());
        txA3.Commit();

        // Pick the copied scope box by its OST_VolumeOfInterest category.
        if (copiedIdsA3 is not null)
        {
            foreach (var cid in copiedIdsA3)
            {
                var e = destDoc.GetElement(cid);
                if (e is null) continue;
                // If several copied ids are scope boxes, the last one wins. If none is, the method
                // returns null and later steps skip the scope box.
                if (e.Category is not null && e.Category.Id.Value == (long)BuiltInCategory.OST_VolumeOfInterest)
                    newScopeBoxId = cid;
            }
        }

        return newScopeBoxId;
    }

    /// <summary>
    /// TxA5: copy From planes from source doc and return the new element Ids.
    /// </summary>
    private static List<ElementId> CopyFromPlanes(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyFromPlanes)}");

        var srcDoc = ctx.Inputs.Doc;
        var destDoc = ctx.Inputs.DestDoc;
        // The From planes are a second copy of the same To planes. Unlike the To copies, they are
        // moved into the quadrant slot and named as From.
        var fromP1 = ctx.Inputs.ToPlane1;
        var fromP2 = ctx.Inputs.ToPlane2;

        var newPlaneIdList = new List<ElementId>();

        using var txA5 = new Transaction(destDoc, "RDO: Copy To planes from source (From copies)");
        var failOptsA5 = txA5.GetFailureHandlingOptions();
        failOptsA5.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
        txA5.SetFailureHandlingOptions(failOptsA5);
        txA5.Start();

        var idsA5 = new List<ElementId> { fromP1.Id, fromP2.Id };
        var copiedIdsA5 = ElementTransformUtils.CopyElements(srcDoc, idsA5, destDoc, Transform.Identity, MakeCopyPasteOptions());
        txA5.Commit();

        // Collect the copied reference planes.
        if (copiedIdsA5 is not null)
        {
            foreach (var cid in copiedIdsA5)
            {
                var el = destDoc.GetElement(cid);
                if (el is not null && el is ReferencePlane)
                    newPlaneIdList.Add(cid);
            }
        }

        return newPlaneIdList;
    }

    /// <summary>
    /// TxA4 + TxA_Move: translate scope box and From planes to their quadrant slot.
    /// </summary>
    private static void PositionScopeBoxAndPlanes(RdoConvertContext ctx, ElementId? newScopeBoxId, List<ElementId> newPlaneIdList)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(PositionScopeBoxAndPlanes)}");

        var destDoc = ctx.Inputs.DestDoc;
        var templateScopeBox = ctx.Transform.TemplateScopeBox;
        var quadrantSlot = ctx.Transform.QuadrantSlot;
        var xyzTo = ctx.Transform.XyzTo;
        var translation = ctx.Transform.Translation;

        using var txA_Move = new Transaction(destDoc, "RDO: Move scope box and planes to quadrant");
        txA_Move.Start();

        // Scope box: local origin may not coincide with its bounding box centre. Compute moveVector
        // from the template's pre-move bbox so the box's final bbox centre lands on quadrantSlot.
        var templateBbox = templateScopeBox.get_BoundingBox(null);
        // Translation is used only when the template has no bounding box.
        XYZ scopeBoxMoveVector = translation;
        if (templateBbox is not null)
        {
            // The template's bounding box can stand in for the copy's pre-move box only because
            // the copy was made with an identity transform.
            var templateBboxCentre = new XYZ(
                (templateBbox.Min.X + templateBbox.Max.X) / 2.0,
                (templateBbox.Min.Y + templateBbox.Max.Y) / 2.0,
                templateBbox.Min.Z);
            // Z is zeroed so the box keeps its elevation. For example, a template box from (0,0)
            // to (40,20) has its centre at (20,10). With a slot at (100,50), the move is
            // (80,40,0).
            scopeBoxMoveVector = new XYZ(
                quadrantSlot.X - templateBboxCentre.X,
                quadrantSlot.Y - templateBboxCentre.Y,
                0.0);
        }
        // The planes are moved from the xyzTo point rather than from their own position. For
        // example, xyzTo (10,5) and slot (100,50) give a move of (90,45,0).
        var planeMoveVector = new XYZ(quadrantSlot.X - xyzTo.X, quadrantSlot.Y - xyzTo.Y, 0.0);

        // Translate From planes first (delta-preserving — no Origin assignment).
        if (newPlaneIdList.Count > 0)
            ElementTransformUtils.MoveElements(destDoc, newPlaneIdList, planeMoveVector);

        // Translate the scope box (now computed via bbox-centre math, not planeMoveVector).
        if (newScopeBoxId is not null)
            ElementTransformUtils.MoveElements(destDoc, new List<ElementId> { newScopeBoxId }, scopeBoxMoveVector);

        txA_Move.Commit();
    }

    /// <summary>
    /// TxB: release the scope box's datum associations and rename the From and To planes.
    /// </summary>
    private static void ConfigureScopeBoxAndPlanes(RdoConvertContext ctx, ElementId? newScopeBoxId, List<ElementId> newPlaneIdList)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ConfigureScopeBoxAndPlanes)}");

        var destDoc = ctx.Inputs.DestDoc;
        var optionName = ctx.Inputs.TargetOptionName;
        var safeName = ctx.Inputs.SafeName;

        using var txB = new Transaction(destDoc, "RDO: Name scope box and rename planes");
        txB.Start();

        // Drop datum associations on the copied scope box and record it.
        if (newScopeBoxId is not null)
        {
            RdoScopeBoxManager.ClearDatumAssociations(destDoc, newScopeBoxId);
            ctx.ScopeBox.ScopeBoxElem = destDoc.GetElement(newScopeBoxId);
        }

        // This is recorded even when null, so later steps can see that no scope box was copied.
        ctx.ScopeBox.NewScopeBoxId = newScopeBoxId;

        // Rename From planes by normal and record them.
        foreach (var pid in newPlaneIdList)
        {
            if (destDoc.GetElement(pid) is not ReferencePlane rp) continue;
            var rpPlane = rp.GetPlane();
            if (rpPlane is null) continue;
            try
            {
                // The tie rule matches CopyToPlanes: when |X| equals |Y|, the plane is named Y and
                // recorded as FromPlane2.
                if (Math.Abs(rpPlane.Normal.X) > Math.Abs(rpPlane.Normal.Y))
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
                // A failed rename is logged, and the transaction still commits the other renames.
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ConfigureScopeBoxAndPlanes)}: [{optionName}] Could not classify/rename From plane Id={pid.Value} — {ex.Message}");
            }
        }

        // Rename To planes.
        if (ctx.ScopeBox.DestToPlane1 is not null)
        {
            // To planes reused from the seed are renamed on every run, so a different SafeName
            // overwrites the name they already carry.
            try { ctx.ScopeBox.DestToPlane1.Name = $"RDO To X - {safeName}"; }
            catch (Exception exRenT1) { Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ConfigureScopeBoxAndPlanes)}: [{optionName}] Could not rename DestToPlane1 to 'RDO To X - {safeName}' — {exRenT1.Message}"); }
        }
        if (ctx.ScopeBox.DestToPlane2 is not null)
        {
            try { ctx.ScopeBox.DestToPlane2.Name = $"RDO To Y - {safeName}"; }
            catch (Exception exRenT2) { Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ConfigureScopeBoxAndPlanes)}: [{optionName}] Could not rename DestToPlane2 to 'RDO To Y - {safeName}' — {exRenT2.Message}"); }
        }

        txB.Commit();
    }

    /// <summary>
    /// Standard CopyPasteOptions for all RDO copy/paste transactions.
    /// Handler: RdoUseDestinationTypesHandler (DuplicateTypeAction.UseDestinationTypes).
    /// </summary>
    public static CopyPasteOptions MakeCopyPasteOptions()
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(MakeCopyPasteOptions)}");
        var opts = new CopyPasteOptions();
        opts.SetDuplicateTypeNamesHandler(new RdoUseDestinationTypesHandler());
        return opts;
    }

    /// <summary>
    /// Compute a world-space bounding box for all model elements owned by the specified DesignOption.
    /// Returns null if no elements found or all bounding boxes are unavailable.
    ///
    /// VB source: InitialScopeBoxCreation_V6 L4861-4912 (ComputeOptionBoundingBox).
    /// </summary>
    public static BoundingBoxXYZ? ComputeOptionBoundingBox(Document doc, DesignOption targetOption)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ComputeOptionBoundingBox)}");

        var elemIds = new List<ElementId>();

        foreach (var el in new FilteredElementCollector(doc)
                           .WhereElementIsNotElementType()
                           .ToElements())
        {
            // Pinned elements never count toward the option's extent.
            if (el is null || !el.IsValidObject || el.Pinned) continue;
            if (el is View || el is BasePoint) continue;
            if (el.Category is null) continue;
            if (el.Category.Id.Value == (long)BuiltInCategory.OST_VolumeOfInterest) continue;
            if (el.Category.CategoryType == CategoryType.Annotation) continue;
            // View-specific elements are skipped.
            if (el.OwnerViewId is not null && el.OwnerViewId != ElementId.InvalidElementId) continue;

            var doParam = el.get_Parameter(BuiltInParameter.DESIGN_OPTION_ID);
            if (doParam is null) continue;
            var doId = doParam.AsElementId();
            // An invalid design option id is skipped, so main-model elements never widen the box.
            if (doId is null || doId == ElementId.InvalidElementId) continue;
            if (doId == targetOption.Id) elemIds.Add(el.Id);
        }

        // An option with no matching elements returns null before any bounding box work is done.
        if (elemIds.Count == 0) return null;

        return RdoScopeBoxManager.ComputeUnionBoundingBox(doc, elemIds);
    }

    /// <summary>
    /// Seed the shared RDO stage doc with every plan, elevation and section view present in the source.
    /// VB parity: MAIN_4.vb L1928 CopyViewTemporaryPlacementAutoLevels (batched,
    /// bingo-name match only).
    ///
    /// Returns count of views newly added to destDoc.
    /// On any failure (including zero-match result) the caller must fall through
    /// to the existing per-option StageDetailsFixtures path.
    /// </summary>
    public static int EnsureViewsInMaster(Document srcDoc, Document destDoc)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(EnsureViewsInMaster)}");

        var viewsCopied = 0;
        // No transaction is opened here. Because Revit refuses changes outside a transaction, the
        // caller must already have one open on destDoc.
        try
        {
            var missingViewIds = GetMissingViews(srcDoc, destDoc);
            if (missingViewIds.Count == 0)
            {
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(EnsureViewsInMaster)}: all source views already present in master (0 to copy)");
                // A return of 0 means either nothing was missing or something failed. The caller
                // treats both the same way.
                return 0;
            }

            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(EnsureViewsInMaster)}: copying {missingViewIds.Count} missing views from source into master");

            var allCopiedViewIds = new List<ElementId>();
            viewsCopied = CopyViewsInBatches(srcDoc, destDoc, missingViewIds, allCopiedViewIds);

            ClearOptionVisibility(destDoc, allCopiedViewIds);

            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(EnsureViewsInMaster)}: {viewsCopied} views copied into master");
        }
        catch (Exception ex)
        {
            // Any exception is logged and swallowed, so the caller sees only the count.
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(EnsureViewsInMaster)} failed — {ex.Message}");
        }

        return viewsCopied;
    }

    /// <summary>
    /// Collect the source view ids that don't yet exist in master. Matches by bingo name +
    /// normalised alias (LayoutOptionRegistry.ViewName &harr; OptionName).
    /// </summary>
    private static List<ElementId> GetMissingViews(Document srcDoc, Document destDoc)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(GetMissingViews)}");

        // Both sets ignore case, so a view whose name differs from a master view only in case is
        // treated as present.
        var existingBingoNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var existingNormalizedNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var master in new FilteredElementCollector(destDoc).OfClass(typeof(View)).Cast<View>())
        {
            if (master is null || !master.IsValidObject) continue;
            var mn = master.Name;
            if (string.IsNullOrEmpty(mn)) continue;
            existingBingoNames.Add(mn);
            existingNormalizedNames.Add(RdoNamingService.NormaliseViewName(mn));
        }

        var missing = new List<ElementId>();
        Action<View> classify = (View? v) =>
        {
            if (v is null || !v.IsValidObject) return;
            var name = v.Name;
            if (string.IsNullOrEmpty(name)) return;
            var isBingo = existingBingoNames.Contains(name);
            var isAlias = existingNormalizedNames.Contains(RdoNamingService.NormaliseViewName(name));
            // A source view counts as missing only when neither its raw name nor its normalised
            // name matches a master view.
            if (!isBingo && !isAlias) missing.Add(v.Id);
        };

        foreach (var planView in new FilteredElementCollector(srcDoc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>())
            classify(planView);

        foreach (var section in new FilteredElementCollector(srcDoc).OfClass(typeof(ViewSection)).Cast<ViewSection>())
        {
            // The ViewSection collector also returns other kinds, such as detail views. Only
            // elevations and sections are kept.
            if (section.ViewType == ViewType.Elevation || section.ViewType == ViewType.Section)
                classify(section);
        }

        return missing;
    }

    /// <summary>
    /// CopyElements in 20-view batches. On batch failure, fall back to per-view retry so
    /// one bad view doesn't fail the whole batch.
    /// </summary>
    private static int CopyViewsInBatches(Document srcDoc, Document destDoc, List<ElementId> missingViewIds, List<ElementId> allCopiedViewIds)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyViewsInBatches)}");

        var viewsCopied = 0;
        const int batchSize = 20;
        for (var start = 0; start < missingViewIds.Count; start += batchSize)
        {
            // For example, 45 missing ids are copied as batches of 20, 20 and 5.
            var batch = missingViewIds.Skip(start).Take(batchSize).ToList();
            try
            {
                var ids = ElementTransformUtils.CopyElements(srcDoc, batch, destDoc, Transform.Identity, MakeCopyPasteOptions());
                if (ids is not null)
                {
                    viewsCopied += ids.Count;
                    allCopiedViewIds.AddRange(ids);
                }
            }
            catch (Exception exBatch)
            {
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(CopyViewsInBatches)}: batch {start}-{start + batchSize} failed — {exBatch.Message}");
                // Each view in the failed batch is retried alone, so one bad view only loses
                // itself.
                foreach (var vid in batch)
                {
                    try
                    {
                        var ids = ElementTransformUtils.CopyElements(srcDoc, new List<ElementId> { vid }, destDoc, Transform.Identity, MakeCopyPasteOptions());
                        if (ids is not null)
                        {
                            viewsCopied += ids.Count;
                            allCopiedViewIds.AddRange(ids);
                        }
                    }
                    catch (Exception exSingle)
                    {
                        var sv = srcDoc.GetElement(vid) as View;
                        Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(CopyViewsInBatches)}: could not copy view '{sv?.Name ?? vid.Value.ToString()}' — {exSingle.Message}");
                    }
                }
            }
        }

        return viewsCopied;
    }

    /// <summary>
    /// Wipe VIEWER_OPTION_VISIBILITY on every copied view. Without this, Revit cascades
    /// DO group deletion into any view whose VIEWER_OPTION_VISIBILITY points at a
    /// deleted DO set (confirmed for elevations — delSetId=-1 means option-scoped).
    /// Setting the param to ElementId::InvalidElementId (-1) marks the view as
    /// "show all geometry regardless of DO set", so removing the DO doesn't take
    /// the view with it. VIEW_OPTIONS is a type param — we clear per-view,
    /// not per-viewtype, so the shared stage doc's other views (Below GL / Level 1)
    /// remain option-scoped.
    /// </summary>
    private static void ClearOptionVisibility(Document destDoc, List<ElementId> copiedViewIds)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ClearOptionVisibility)}");

        var clearedOptionCount = 0;
        foreach (var vid in copiedViewIds)
        {
            try
            {
                // Returned ids that are not valid views are skipped.
                if (destDoc.GetElement(vid) is not View copiedView || !copiedView.IsValidObject) continue;
                var p = copiedView.get_Parameter(BuiltInParameter.VIEWER_OPTION_VISIBILITY);
                if (p is null || p.IsReadOnly) continue;
                var cur = p.AsElementId();
                // Views with no option set are left alone, so the count includes only views that
                // were actually changed.
                if (cur is null || cur == ElementId.InvalidElementId) continue;
                // This clears the parameter on this view only. The type-level setting is
                // untouched, so other views in the stage doc stay option-scoped.
                p.Set(ElementId.InvalidElementId);
                clearedOptionCount++;
            }
            catch (Exception exVov)
            {
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(ClearOptionVisibility)}: could not clear VIEWER_OPTION_VISIBILITY on copied view {vid.Value} — {exVov.Message}");
            }
        }
        if (clearedOptionCount > 0) Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ClearOptionVisibility)}: cleared VIEWER_OPTION_VISIBILITY on {clearedOptionCount} copied views (prevents cascade-delete when DO set is removed)");
    }

    /// <summary>
    /// Probe whether the Document Option named <paramref name="targetOptionName"/> is the
    /// "facade winner" for at least one paired From/To plan view in <paramref name="planViews"/>.
    /// Returns the facade prefix to use when naming elements in this option, or null.
    /// </summary>
    public static string? DetectFacadeWinningPrefix(Document doc, List<ViewPlan> planViews, string targetOptionName, Dictionary<string, List<ElementId>> perViewDetailIds,
        string? optionNameParamName = null, string? prefixParamName = null)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DetectFacadeWinningPrefix)}");

        // The prefix is a letter, then digits, then "_" or "-", at the start of the name, in
        // either case. For example, "A12_North" gives "A12_", while "AB1_North" gives no match.
        var prefixRegex = new Regex(@"^([A-Z]\d+[_\-])", RegexOptions.IgnoreCase);

        // The strategies run in a fixed order, and the first non-null prefix wins. The later ones
        // are only fallbacks.
        var result = DetectBySharedParameters(planViews, targetOptionName, prefixRegex, optionNameParamName, prefixParamName);
        if (result is not null) return result;

        result = DetectByViewTypeName(doc, planViews, targetOptionName, prefixRegex);
        if (result is not null) return result;

        result = DetectByPrefixCount(doc, targetOptionName, perViewDetailIds, prefixRegex);
        if (result is not null) return result;

        Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DetectFacadeWinningPrefix)}: [{targetOptionName}] All auto-detect strategies failed — skipping option");
        // A null result tells the caller to skip this option.
        return null;
    }
}
