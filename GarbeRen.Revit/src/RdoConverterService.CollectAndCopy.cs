using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// The collection steps of a design-option conversion (the option's model elements, the Main Model
/// elements in its footprint, and the detail elements of the source views) and the copy of the
/// collected details into the matching views of the master.
/// </summary>
public partial class RdoConverterService
{
    /// <summary>
    /// Collects the target option's model elements, the Main Model elements whose extents reach
    /// into the option's, and the option's bounding box. Returns false, with FatalError set, when
    /// the option holds no model element or its extents cannot be computed.
    /// </summary>
    private static bool CollectModelElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{ClassName}.{nameof(CollectModelElements)}");
        ctx.Inputs.StepCallback?.Invoke("Collecting Design Option elements…", 1);
        Document doc = ctx.Inputs.Doc;
        ElementId targetOptionId = ctx.Inputs.TargetOption.Id;

        var designOptionElemIds = new List<ElementId>();
        var mainModelCandidates = new List<Element>();
        foreach (Element el in new FilteredElementCollector(doc).WhereElementIsNotElementType().ToElements())
        {
            if (el is null || !el.IsValidObject) continue;
            if (el is View || el is BasePoint || el is ReferencePlane || el is Level || el is Grid) continue;
            if (el is RevitLinkInstance || el is ImportInstance) continue;
            if (el.Category is null || el.Category.CategoryType == CategoryType.Annotation) continue;
            long categoryId = el.Category.Id.Value;
            if (categoryId == (long)BuiltInCategory.OST_VolumeOfInterest || categoryId == (long)BuiltInCategory.OST_Cameras) continue;
            // View-specific elements are details; they are collected per view.
            if (el.OwnerViewId is not null && el.OwnerViewId != ElementId.InvalidElementId) continue;
            // Group members travel with their group.
            if (el.GroupId is not null && el.GroupId != ElementId.InvalidElementId) continue;

            Parameter optionParam = el.get_Parameter(BuiltInParameter.DESIGN_OPTION_ID);
            if (optionParam is null) continue;
            ElementId optionId = optionParam.AsElementId();
            if (optionId == targetOptionId)
                designOptionElemIds.Add(el.Id);
            else if (optionId is null || optionId == ElementId.InvalidElementId)
                mainModelCandidates.Add(el);
        }

        if (designOptionElemIds.Count == 0)
        {
            ctx.Inputs.Result.FatalError = $"{RdoConvertResult.FatalNoElements} in Design Option '{ctx.Inputs.TargetOptionName}'.";
            Logger.LogWarning($"{ClassName}.{nameof(CollectModelElements)}: [{ctx.Inputs.TargetOptionName}] FatalError — {ctx.Inputs.Result.FatalError}");
            return false;
        }

        BoundingBoxXYZ sourceBb = RdoScopeBoxManager.ComputeUnionBoundingBox(doc, designOptionElemIds);
        if (sourceBb is null)
        {
            ctx.Inputs.Result.FatalError = $"{RdoConvertResult.FatalNoBoundingBox} for Design Option '{ctx.Inputs.TargetOptionName}'.";
            Logger.LogWarning($"{ClassName}.{nameof(CollectModelElements)}: [{ctx.Inputs.TargetOptionName}] FatalError — {ctx.Inputs.Result.FatalError}");
            return false;
        }

        var mainModelElemIds = new List<ElementId>();
        foreach (Element el in mainModelCandidates)
        {
            BoundingBoxXYZ bb = el.get_BoundingBox(null);
            if (bb is null) continue;
            if (bb.Max.X > sourceBb.Min.X && bb.Min.X < sourceBb.Max.X && bb.Max.Y > sourceBb.Min.Y && bb.Min.Y < sourceBb.Max.Y)
                mainModelElemIds.Add(el.Id);
        }

        ctx.ModelCollection.DesignOptionElemIds = designOptionElemIds;
        ctx.ModelCollection.MainModelElemIds = mainModelElemIds;
        ctx.ModelCollection.SourceBb = sourceBb;
        Logger.LogInfo($"{ClassName}.{nameof(CollectModelElements)}: [{ctx.Inputs.TargetOptionName}] {designOptionElemIds.Count} Design Option and {mainModelElemIds.Count} Main Model elements collected");
        return true;
    }

    /// <summary>
    /// Collects the detail elements of the source views for the target option (facade prefix views
    /// first) and the spot dimensions, and stores them in the context. The option's model elements
    /// are what tags and dimensions on plan views must refer to.
    /// </summary>
    private static void CollectDetailElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{ClassName}.{nameof(CollectDetailElements)}");
        ctx.Inputs.StepCallback?.Invoke("Collecting detail elements…", 2);

        List<View> planViews = null;
        List<View> elevationViews = null;
        List<View> sourceViews = OrderSourceViews(GetSourceViews(ctx.Inputs.Doc, ref planViews, ref elevationViews), ctx.Inputs.FacadeWinningPrefix);

        var eligibleSet = new HashSet<ElementId>(ctx.ModelCollection.DesignOptionElemIds);
        var seenAcrossViews = new HashSet<ElementId>();
        var perViewDetailIds = new Dictionary<string, List<ElementId>>();
        var viewsNeedingReexpose = new HashSet<string>();
        var doSpecificViewUniqueIds = new HashSet<string>();

        CollectViewDetailElements(ctx, sourceViews, eligibleSet, seenAcrossViews, perViewDetailIds, viewsNeedingReexpose, doSpecificViewUniqueIds);
        CollectSpotDimensions(ctx, planViews, elevationViews, eligibleSet, perViewDetailIds, viewsNeedingReexpose);
        StoreCollectionResults(ctx, planViews, elevationViews, perViewDetailIds, seenAcrossViews, eligibleSet, viewsNeedingReexpose, doSpecificViewUniqueIds);
    }

    /// <summary>
    /// Copies each source view's collected details into the matching master view. Plan details are
    /// placed with the model copy's transform; elevation and section details with the part of the
    /// translation in the view's plane, while the elevation's marker is moved to the option's slot.
    /// Crops are lifted and the option exposed on both sides (for views holding spot annotations)
    /// for the copy, and put back afterwards. Each view group's outcome goes into the result.
    /// </summary>
    private static void CopyDetailElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{ClassName}.{nameof(CopyDetailElements)}");
        ctx.Inputs.StepCallback?.Invoke("Copying detail elements…", 6);

        Document sourceDoc = ctx.Inputs.Doc;
        Document destDoc = ctx.Inputs.DestDoc;
        string targetOptionName = ctx.Inputs.TargetOptionName;
        XYZ translation = ctx.Transform.Translation ?? XYZ.Zero;
        Transform planTransform = ctx.Transform.CopyTransform ?? Transform.Identity;

        var destViewByName = new Dictionary<string, View>();
        var destViewByNormName = new Dictionary<string, View>();
        var destMainFloorPlanByLevelId = new Dictionary<ElementId, ViewPlan>();
        BuildDestViewLookups(destDoc, destViewByName, destViewByNormName, destMainFloorPlanByLevelId);

        foreach (KeyValuePair<string, List<ElementId>> group in ctx.DetailCollection.PerViewDetailIds)
        {
            if (!ResolveDestView(ctx, group.Key, group.Value.Count, destViewByName, destViewByNormName, destMainFloorPlanByLevelId,
                    out View sourceView, out View destView, out bool matchedByNormalisedName))
                continue;

            bool isElevOrSection = sourceView.ViewType == ViewType.Elevation || sourceView.ViewType == ViewType.Section;
            var ids = group.Value.Where(id => sourceDoc.GetElement(id) != null).ToList();
            SplitElementsByCategory(sourceDoc, ids, targetOptionName, out List<ElementId> standaloneIds, out List<ElementId> hostAttachedIds);
            if (ctx.Inputs.IsFacadeSource)
                LogFacadeDestViewDiag(destView, targetOptionName, translation);

            // A facade elevation is emptied the first time this run copies into it, so it holds
            // only the winning option's annotations.
            if (isElevOrSection && ctx.Inputs.IsFacadeSource && ctx.Inputs.ElevViewsAlreadyPopulated != null
                && ctx.Inputs.ElevViewsAlreadyPopulated.Add(destView.Id))
                ClearDestViewAnnotations(destDoc, destView, targetOptionName, "facade elevation");

            bool needsReexpose = ctx.DetailCollection.ViewsNeedingReexpose.Contains(group.Key);
            Parameter reexposeParam = null;
            ElementId reexposeOrigId = ElementId.InvalidElementId;
            if (needsReexpose)
                ReexposeSourceView(sourceDoc, sourceView, ctx.Inputs.TargetOption.Id, targetOptionName, ref needsReexpose, out reexposeParam, out reexposeOrigId);
            bool destExposed = needsReexpose && ctx.Transform.TargetOptInDestEarly != null
                && ExposeDestViewOption(destDoc, destView, ctx.Transform.TargetOptInDestEarly.Id, targetOptionName);

            DisableSourceCrop(sourceDoc, sourceView, targetOptionName, out bool sourceCropChanged, out Parameter cropParam, out Parameter cropVisParam,
                out Parameter annoCropParam, out int origCrop, out int origCropVis, out int origAnnoCrop);
            bool destCropChanged = false;
            Parameter destCropParam = null;
            int destCropOrigVal = 0;
            DisableDestCrop(destDoc, destView, ref destCropChanged, ref destCropParam, ref destCropOrigVal);

            bool elevMarkerMoved = false;
            ElementId elevMarkerViewerId = ElementId.InvalidElementId;
            Transform xform = planTransform;
            if (isElevOrSection)
            {
                LogElevDiagnostics(sourceDoc, sourceView, destView, targetOptionName, translation, ids);
                MoveElevMarker(destDoc, destView, translation, targetOptionName, ref elevMarkerMoved, ref elevMarkerViewerId);
                xform = Transform.CreateTranslation(ComputeElevationInPlaneTranslation(destView.RightDirection, destView.UpDirection, translation));
            }

            bool detailCopied = false;
            int detailCopiedCount = 0;
            var skippedElements = new List<RdoElementFailure>();
            try
            {
                CopyElementsBatchWithFallback(sourceDoc, destDoc, sourceView, destView, standaloneIds, xform, isElevOrSection, ref detailCopied, ref detailCopiedCount, skippedElements);
                CopyElementsBatchWithFallback(sourceDoc, destDoc, sourceView, destView, hostAttachedIds, xform, isElevOrSection, ref detailCopied, ref detailCopiedCount, skippedElements);
            }
            finally
            {
                if (elevMarkerMoved)
                    RestoreElevMarker(destDoc, destView, translation, targetOptionName, elevMarkerViewerId);
                if (destCropChanged)
                    RestoreDestCrop(destDoc, destView, destCropParam, destCropOrigVal);
                if (sourceCropChanged)
                    RestoreSourceCrop(sourceDoc, sourceView, targetOptionName, cropParam, cropVisParam, annoCropParam, origCrop, origCropVis, origAnnoCrop);
                if (destExposed)
                    RestoreDestViewOption(destDoc, destView, targetOptionName);
                if (needsReexpose && reexposeParam != null)
                    RestoreSourceViewOption(sourceDoc, sourceView, reexposeParam, reexposeOrigId);
            }

            if (detailCopied)
                ctx.Inputs.Result.ViewsGrouped++;
            ctx.Inputs.Result.ViewGroupDetails.Add(new RdoViewGroupDetail
            {
                ViewName = sourceView.Name,
                Succeeded = detailCopied,
                WasRetried = skippedElements.Count > 0,
                ExcludedCount = skippedElements.Count,
                Reason = detailCopied ? "" : "No detail element could be copied",
                SkippedElements = skippedElements
            });
            Logger.LogInfo($"{ClassName}.{nameof(CopyDetailElements)}: [{targetOptionName}] '{sourceView.Name}' → '{destView.Name}': {detailCopiedCount} copied, {skippedElements.Count} skipped{(matchedByNormalisedName ? " (matched by normalised name)" : "")}");
        }
    }
}
