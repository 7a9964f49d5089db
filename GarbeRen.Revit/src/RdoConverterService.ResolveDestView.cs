/*
 * Matches each detail group's source view to a view in the destination document, and separately
 * sorts element ids into host-attached and standalone sets. BuildDestViewLookups must run first:
 * it fills the three dictionaries that ResolveDestView and its helpers then only read.
 * ResolveDestView calls MatchDestView, which tries a chain of lookups and stops at the first hit:
 * UniqueId, exact name, normalised name, then level redirect. When no view matches,
 * ReportNoMatchSkip records the skip. Otherwise the facade and elevation skip checks get the final
 * say. Skips are counted and recorded in the shared ctx.Inputs.Result.
 */
using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit;

public partial class RdoConverterService
{
    /// <summary>
    /// Splits element IDs into host-attached (walls/floors/roofs/ceilings/curtain wall parts)
    /// and standalone (detail lines etc.).
    /// </summary>
    private static void SplitElementsByCategory(
        Document doc,
        System.Collections.Generic.IList<ElementId> elementIds,
        string targetOptionName,
        out System.Collections.Generic.List<ElementId> standaloneIds,
        out System.Collections.Generic.List<ElementId> hostAttachedIds)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(SplitElementsByCategory)}");
		// Both outputs start as new lists, and each input id is added to exactly one of them.
		standaloneIds = [];
        hostAttachedIds = [];

        var hostAttachedCategories = new System.Collections.Generic.HashSet<BuiltInCategory>
        {
            BuiltInCategory.OST_Walls,
            BuiltInCategory.OST_Floors,
            BuiltInCategory.OST_Roofs,
            BuiltInCategory.OST_Ceilings,
            BuiltInCategory.OST_CurtainWallMullions,
            BuiltInCategory.OST_CurtainWallPanels
        };

        foreach (var elemId in elementIds)
        {
            var elem = doc.GetElement(elemId);
            // INVALID is never in the set, so ids that resolve to no element, or to an element
            // without a category, end up in the standalone list.
            var catBic = BuiltInCategory.INVALID;
            if (elem?.Category != null)
            {
                try
                {
                    // A category id that is not a built-in category gives an enum value outside
                    // the set, so that element also counts as standalone; a failure here is only
                    // logged.
                    catBic = (BuiltInCategory)elem.Category.Id.Value;
                }
                catch (Exception ex)
                {
                    Logger.LogInfo($"{nameof(RdoConverterService)}: [{targetOptionName}] Could not resolve BuiltInCategory for element Id={elemId.Value} — {ex.Message}");
                }
            }

            if (hostAttachedCategories.Contains(catBic))
                hostAttachedIds.Add(elemId);
            else
                standaloneIds.Add(elemId);
        }
    }

    /// <summary>
    /// Caches views by name and normalised name, and collects the main floor-plan view per Level
    /// for DO-level redirect.
    /// </summary>
    private static void BuildDestViewLookups(
        Document destDoc,
        Dictionary<string, View> destViewByName,
        Dictionary<string, View> destViewByNormName,
        Dictionary<ElementId, ViewPlan> destMainFloorPlanByLevelId)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(BuildDestViewLookups)}");

        // Every View is collected, including templates, so the name dictionaries can also resolve
        // to template views.
        foreach (View? destViewRaw in new FilteredElementCollector(destDoc).OfClass(typeof(View)).Cast<View>())
        {
            if (destViewRaw is null || !destViewRaw.IsValidObject)
                continue;
            var viewName = destViewRaw.Name;
            if (string.IsNullOrEmpty(viewName))
                continue;

            // With duplicate names, the first view returned by the collector wins and later ones
            // are ignored.
            if (!destViewByName.ContainsKey(viewName))
                destViewByName[viewName] = destViewRaw;

            // Different raw names can normalise to the same key; again only the first view seen is
            // kept.
            var normViewName = RdoNamingService.NormaliseViewName(viewName);
            if (!destViewByNormName.ContainsKey(normViewName))
                destViewByNormName[normViewName] = destViewRaw;

            // Views skipped here still appear in both name dictionaries. Only non-template,
            // non-facade plan views are considered as the main floor plan for a level.
            if (destViewRaw is not ViewPlan destViewPlan || destViewPlan.IsTemplate || FacadePrefixPattern.IsMatch(viewName))
                continue;

            try
            {
                var optionParam = destViewPlan.get_Parameter(BuiltInParameter.DESIGN_OPTION_ID);
                var designOptionId = optionParam?.AsElementId() ?? ElementId.InvalidElementId;
                // Plans assigned to a design option are excluded, so only Main Model plans can
                // become a level's redirect target.
                if (designOptionId is not null && designOptionId != ElementId.InvalidElementId)
                    continue;

                var level = destViewPlan.GenLevel;
                if (level is null)
                    continue;

                // The candidate replaces the stored plan only on a strictly higher score. On a
                // tie, for example both scoring 2, the view collected first stays.
                var candidateScore = ScoreFloorPlanView(destViewRaw.ViewType, viewName);
                destMainFloorPlanByLevelId.TryGetValue(level.Id, out var currentBest);
                if (currentBest is null)
                {
                    destMainFloorPlanByLevelId[level.Id] = destViewPlan;
                    continue;
                }

                var currentScore = ScoreFloorPlanView(currentBest.ViewType, currentBest.Name);
                if (candidateScore > currentScore)
                    destMainFloorPlanByLevelId[level.Id] = destViewPlan;
            }
            catch (Exception scanEx)
            {
                // A failure here only drops this view from the per-level scan; it was already
                // added to both name dictionaries above.
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(BuildDestViewLookups)}: Skipped dest view '{destViewRaw.Name}' during main floor plan scan — {scanEx.Message}");
            }
        }
    }

    /// <summary>
    /// Resolves the source and destination views for a DO view group.
    /// Returns <c>true</c> if the group should be processed; <c>false</c> if it should be skipped.
    /// </summary>
    private static bool ResolveDestView(
        RdoConvertContext ctx,
        string sourceViewUniqueId,
        int elementCount,
        Dictionary<string, View> destViewByName,
        Dictionary<string, View> destViewByNormName,
        Dictionary<ElementId, ViewPlan> destMainFloorPlanByLevelId,
        out View? sourceView,
        out View? destView,
        out bool matchedByNormalisedName)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ResolveDestView)}");
		// sourceView is null when the unique id no longer resolves in the source document.
		// Matching still runs, but then only the UniqueId lookup in the destination can succeed.
		sourceView = ctx.Inputs.Doc.GetElement(sourceViewUniqueId) as View;
        destView = null;
        matchedByNormalisedName = false;

        MatchDestView(ctx, sourceViewUniqueId, sourceView, destViewByName, destViewByNormName,
            destMainFloorPlanByLevelId, ref destView, ref matchedByNormalisedName);

        // No match is recorded as a failed group with a reason, and ViewsSkipped goes up by one.
        if (destView is null)
        {
            ReportNoMatchSkip(ctx, sourceView, sourceViewUniqueId, elementCount);
            return false;
        }

        // This is reached only when the destination matched by UniqueId but the source view is
        // missing. The group is dropped without adding a detail entry.
        if (sourceView is null) return false;
        if (ShouldSkipFacadeVariant(ctx, sourceView, matchedByNormalisedName)) return false;
        if (ShouldSkipInteriorElevation(ctx, sourceView)) return false;

        return true;
    }

    /// <summary>
    /// Matches a source view to a master view using UniqueId, then name, then normalised name
    /// (via RenamedViewMap for facade-prefixed views, then via normalised-name fallback),
    /// then by level for DO-specific floor plans.
    /// </summary>
    private static void MatchDestView(
        RdoConvertContext ctx,
        string sourceViewUniqueId,
        View? sourceView,
        Dictionary<string, View> destViewByName,
        Dictionary<string, View> destViewByNormName,
        Dictionary<ElementId, ViewPlan> destMainFloorPlanByLevelId,
        ref View? destView,
        ref bool matchedByNormalisedName)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(MatchDestView)}");
		// In a facade pass, facade-prefixed views skip the UniqueId and exact-name steps and are
		// matched only through normalised names or the level redirect.
		var isFacadePrefixedView = ctx.Inputs.IsFacadeSource && sourceView is not null &&
                                    FacadePrefixPattern.IsMatch(sourceView.Name);

        destView = isFacadePrefixedView ? null : ctx.Inputs.DestDoc.GetElement(sourceViewUniqueId) as View;

        if (destView is null && sourceView is not null && !isFacadePrefixedView)
        {
            // On a miss, TryGetValue leaves destView null, so the next step still runs.
            destViewByName.TryGetValue(sourceView.Name, out destView);
            if (destView is not null)
                Logger.LogInfo(
                    $"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] " +
                    $"View '{sourceView.Name}' matched by name (UniqueId changed on detach)");
        }

        // This step sets matchedByNormalisedName. That flag later lets ShouldSkipFacadeVariant
        // reject groups that are not the winning facade variant.
        if (destView is null && sourceView is not null)
            MatchDestViewByNormalisedName(ctx, sourceView, isFacadePrefixedView,
                destViewByNormName, ref destView, ref matchedByNormalisedName);

        // The level redirect is the last resort. It does not set matchedByNormalisedName, so the
        // facade variant check passes for its result.
        if (destView is null && sourceView is not null)
            RedirectDoSpecificViewByLevel(ctx, sourceView, sourceViewUniqueId,
                destMainFloorPlanByLevelId, out destView);
    }

    private static void MatchDestViewByNormalisedName(
        RdoConvertContext ctx,
        View sourceView,
        bool isFacadePrefixedView,
        Dictionary<string, View> destViewByNormName,
        ref View? destView,
        ref bool matchedByNormalisedName)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(MatchDestViewByNormalisedName)}");
		var normName = RdoNamingService.NormaliseViewName(sourceView.Name);
        // The value passed in by ref is discarded, so the method decides the match on its own.
        destView = null;

        // RenamedViewMap is consulted only for facade-prefixed views. It maps a normalised name to
        // a destination element id.
        if (isFacadePrefixedView && ctx.Inputs.RenamedViewMap is not null)
        {
            ElementId? renamedMasterId = null;
            if (ctx.Inputs.RenamedViewMap.TryGetValue(normName, out renamedMasterId))
            {
                var renamedDestView = ctx.Inputs.DestDoc.GetElement(renamedMasterId) as View;
                if (renamedDestView is not null && renamedDestView.IsValidObject)
                {
                    destView = renamedDestView;
                    matchedByNormalisedName = true;
                    Logger.LogInfo(
                        $"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] " +
                        $"View '{sourceView.Name}' - RenamedViewMap['{normName}'] - id={renamedMasterId!.Value} ('{destView.Name}')");
                }
                else
                {
                    // A stale map entry is not fatal; matching continues with the plain
                    // normalised-name dictionary below.
                    Logger.LogWarning(
                        $"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] " +
                        $"RenamedViewMap['{normName}'] id={renamedMasterId!.Value} is no longer valid - falling back to name lookup");
                }
            }
        }

        if (destView is null)
        {
            // Both routes to a match set matchedByNormalisedName to true.
            destViewByNormName.TryGetValue(normName, out destView);
            if (destView is not null)
            {
                matchedByNormalisedName = true;
                Logger.LogInfo(
                    $"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] " +
                    $"View '{sourceView.Name}' - normalised to '{normName}' - matched '{destView.Name}' in master");
            }
        }
    }

    /// <summary>
    /// Redirects a DO-specific floor plan view (e.g. FP-200 DO2) to the matching level's
    /// main floor plan view (e.g. FP-200) in master when the exact DO view name has no match.
    /// </summary>
    private static void RedirectDoSpecificViewByLevel(
        RdoConvertContext ctx,
        View sourceView,
        string sourceViewUniqueId,
        Dictionary<ElementId, ViewPlan> destMainFloorPlanByLevelId,
        out View? destView)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RedirectDoSpecificViewByLevel)}");
		destView = null;
        // Only plan views that the detail collection has flagged as design-option-specific are
        // redirected; any other view leaves destView null.
        if (sourceView is not ViewPlan sourceViewPlan || !ctx.DetailCollection.DoSpecificViewUniqueIds.Contains(sourceViewUniqueId))
            return;

        try
        {
            var sourceLevel = sourceViewPlan.GenLevel;
            if (sourceLevel is null)
                return;

            Level? destLevel = null;
            // Destination levels are scanned on every call and matched by name, ignoring case. The
            // first level found is used.
            foreach (var candLevel in new FilteredElementCollector(ctx.Inputs.DestDoc).OfClass(typeof(Level)).Cast<Level>())
            {
                if (candLevel is not null && string.Equals(candLevel.Name, sourceLevel.Name, System.StringComparison.OrdinalIgnoreCase))
                {
                    destLevel = candLevel;
                    break;
                }
            }

            if (destLevel is null)
                return;

            // A level with no qualifying Main Model plan leaves destView null, so the caller
            // reports the group as having no match.
            destMainFloorPlanByLevelId.TryGetValue(destLevel.Id, out var mainFloorView);
            if (mainFloorView is not null)
            {
                destView = mainFloorView;
                Logger.LogInfo(
                    $"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] " +
                    $"DO view '{sourceView.Name}' - level '{sourceLevel.Name}' - redirected to '{destView.Name}' in master");
            }
        }
        catch (Exception levelEx)
        {
            Logger.LogWarning(
                $"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] " +
                $"Level-based redirect failed for '{sourceView.Name}' - {levelEx.Message}");
        }
    }

    /// <summary>
    /// Records a detail group that was skipped because no matching destination view could be resolved.
    /// </summary>
    private static void ReportNoMatchSkip(
        RdoConvertContext ctx,
        View? sourceView,
        string sourceViewUniqueId,
        int elementCount)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ReportNoMatchSkip)}");
		// When the source view is gone, the log and the result entry fall back to its unique id.
		var skippedViewName = sourceView?.Name ?? $"UniqueId={sourceViewUniqueId}";
        Logger.LogWarning(
            $"{nameof(RdoConverterService)}: No matching view in master for '{skippedViewName}' - skipping {elementCount} detail elements");
        ctx.Inputs.Result.ViewsSkipped++;
        ctx.Inputs.Result.ViewGroupDetails.Add(new RdoViewGroupDetail
        {
            ViewName = skippedViewName,
            Succeeded = false,
            Reason = "No matching view in master document"
        });
    }
}
