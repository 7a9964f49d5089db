using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;
using DB = Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
///     Extracts plan details and 3D objects from a Revit Design Option (RDO) and
///     inserts them into the GarbeRen Configuration File.
///     Source document remains unmodified throughout. No linked documents.
///     Returns an RdoConvertResult populated with mapping metadata and progress detail.
///     Supports three source types: Model (single-option FLPs), RDB (multi-option FLP files), and Facades (F-file master views).
/// </summary>
public partial class RdoConverterService
{
    /// <summary>
    ///     Collects plan, ceiling, and elevation views from the source document.
    /// </summary>
    /// <param name="doc">Source document.</param>
    /// <param name="planViews">Output list for plan and ceiling views.</param>
    /// <param name="elevationViews">Output list for elevation and section views.</param>
    /// <returns>Combined list of all source views.</returns>
    private static List<DB.View> GetSourceViews(DB.Document doc, ref List<DB.View> planViews, ref List<DB.View> elevationViews)
    {
        Logger.LogDebug($"{"RdoConverterService"}.{"GetSourceViews"}");
        planViews = new DB.FilteredElementCollector(doc)
            .OfClass(typeof(DB.ViewPlan))
            .Cast<DB.View>()
            .Where(v => !v.IsTemplate)
            .ToList();
        // Only elevation and section ViewSections are kept; other ViewSection types, such as
        // detail views, are dropped.
        elevationViews = new DB.FilteredElementCollector(doc)
            .OfClass(typeof(DB.ViewSection))
            .Cast<DB.ViewSection>()
            .Where(v => !v.IsTemplate && (v.ViewType == ViewType.Elevation || v.ViewType == ViewType.Section))
            .Cast<DB.View>()
            .ToList();
        // Plan views come first, then elevations and sections; later ordering and dedup depend on
        // this list.
        var sourceViews = new List<DB.View>(planViews);
        sourceViews.AddRange(elevationViews);
        return sourceViews;
    }

    /// <summary>
    ///     Orders source views so facade prefix views are processed first.
    /// </summary>
    /// <param name="sourceViews">Views to order.</param>
    /// <param name="facadeWinningPrefix">Prefix for priority ordering, or empty.</param>
    /// <returns>Ordered view list.</returns>
    private static List<DB.View> OrderSourceViews(List<DB.View> sourceViews, string facadeWinningPrefix)
    {
        Logger.LogDebug($"{"RdoConverterService"}.{"OrderSourceViews"}");
        // Sorting the views is stable: prefix views sort with key 0 and the rest with key 1, then
        // by name. With no prefix, the list is returned in collector order. For example, with
        // prefix "F0_", views "B", "F0_A" and "A" come out as "F0_A", "A", "B".
        return !string.IsNullOrEmpty(facadeWinningPrefix)
            ? (from v in sourceViews
               orderby v.Name.StartsWith(facadeWinningPrefix) ? 0 : 1
               select v).ThenBy(v => v.Name).ToList()
            : sourceViews;
    }

    /// <summary>
    ///     Exposes the target option on each source view and collects eligible detail elements.
    ///     For Facades source type, only F-prefix (F0–F4) elevation/section views are processed.
    /// </summary>
    /// <param name="ctx">Shared context — reads Doc, TargetOption, TargetOptionName, IsFacadeSource, ModelCollection.SourceBb.</param>
    /// <param name="sourceViews">Views to process.</param>
    /// <param name="eligibleSet">IDs of eligible detail elements from Model Collection.</param>
    /// <param name="seenAcrossViews">Tracks element IDs seen across multiple views to avoid double-counting.</param>
    /// <param name="perViewDetailIds">Output — detail element IDs collected per view unique ID.</param>
    /// <param name="viewsNeedingReexpose">Set of view unique IDs that need option re-exposed after copy.</param>
    /// <param name="doSpecificViewUniqueIds">Unique IDs of views where visibility param was set to a specific option.</param>
    private static void CollectViewDetailElements(RdoConvertContext ctx, List<DB.View> sourceViews, HashSet<DB.ElementId> eligibleSet, HashSet<DB.ElementId> seenAcrossViews, Dictionary<string, List<DB.ElementId>> perViewDetailIds, HashSet<string> viewsNeedingReexpose, HashSet<string> doSpecificViewUniqueIds)
    {
        Logger.LogDebug($"{"RdoConverterService"}.{"CollectViewDetailElements"}");
        var doc = ctx.Inputs.Doc;
        var targetOption = ctx.Inputs.TargetOption;
        var targetOptionName = ctx.Inputs.TargetOptionName;
        var sourceBb = ctx.ModelCollection.SourceBb;

        // Option visibility is changed temporarily inside this transaction and restored for each
        // view before commit. The commit can only leave a changed value on a view where the
        // restore failed and was logged.
        using (var tx = new DB.Transaction(doc, "RDO: Expose Design Option for collection"))
        {
            tx.Start();

            foreach (var vp in sourceViews)
            {
                var viewOptParam = vp.get_Parameter(BuiltInParameter.VIEWER_OPTION_VISIBILITY);
                DB.ElementId originalOptId = DB.ElementId.InvalidElementId;
                var optIdSet = false;

                if (viewOptParam != null && !viewOptParam.IsReadOnly)
                {
                    originalOptId = viewOptParam.AsElementId();
                    // A view that already points at a specific option is recorded, and its
                    // original id is passed to the include filter, where it bypasses the
                    // cross-view dedup.
                    if (originalOptId != null && originalOptId != DB.ElementId.InvalidElementId)
                        doSpecificViewUniqueIds.Add(vp.UniqueId);

                    try
                    {
                        // The view is switched to the target option and regenerated before
                        // collecting, so that option's elements appear in the view-scoped
                        // collector. The original value is put back after collecting, inside the
                        // same transaction.
                        viewOptParam.Set(targetOption.Id);
                        doc.Regenerate();
                        optIdSet = true;
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        Logger.LogInfo($"{"RdoConverterService"}.{"CollectViewDetailElements"}: Failed to set VIEWER_OPTION_VISIBILITY on view — {ex.Message}");
                        ProjectData.ClearProjectError();
                    }
                }

                var isElevOrSection = vp.ViewType == ViewType.Elevation || vp.ViewType == ViewType.Section;

                if (isElevOrSection && ctx.Inputs.IsFacadeSource)
                {
                    // In a facade source, only elevation and section views named like "F<digits>_"
                    // are kept. The option change is undone before skipping the view, so a skipped
                    // view keeps its original setting.
                    var fFacadeView = Regex.IsMatch(vp.Name, "^F\\d+_");
                    if (!fFacadeView)
                    {
                        // optIdSet is true only when the parameter was writable and Set succeeded,
                        // so viewOptParam is non-null inside this branch.
                        if (optIdSet)
                            try
                            {
                                viewOptParam.Set(originalOptId);
                            }
                            catch (Exception ex2)
                            {
                                ProjectData.SetProjectError(ex2);
                                Logger.LogInfo($"{"RdoConverterService"}.{"CollectViewDetailElements"}: Could not restore option visibility param on skipped facade view '{vp.Name}' — {ex2.Message}");
                                ProjectData.ClearProjectError();
                            }

                        continue;
                    }
                }

                var detailElems = new List<DB.ElementId>();
                IEnumerator<DB.Element> enumerator = default;

                try
                {
                    // A view-scoped collector returns only what is visible in vp under the option
                    // exposed above.
                    enumerator = new DB.FilteredElementCollector(doc, vp.Id)
                        .WhereElementIsNotElementType()
                        .ToElements()
                        .GetEnumerator();

                    while (enumerator.MoveNext())
                    {
                        var detail = enumerator.Current;
                        if (ShouldIncludeElement(detail, vp, isElevOrSection, originalOptId, eligibleSet, seenAcrossViews, sourceBb, viewsNeedingReexpose))
                            detailElems.Add(detail.Id);
                    }
                }
                finally
                {
                    enumerator?.Dispose();
                }

                if (optIdSet)
                    try
                    {
                        viewOptParam.Set(originalOptId);
                    }
                    catch (Exception ex3)
                    {
                        ProjectData.SetProjectError(ex3);
                        Logger.LogInfo($"{"RdoConverterService"}.{"CollectViewDetailElements"}: Could not restore option visibility param on view '{vp.Name}' — {ex3.Message}");
                        ProjectData.ClearProjectError();
                    }

                // Views with no accepted elements get no entry, so perViewDetailIds, and with it
                // ViewsAttempted, counts only views that produced something.
                if (detailElems.Count <= 0) continue;

                Logger.LogInfo($"{"RdoConverterService"}.{"CollectViewDetailElements"}: [{targetOptionName}]   View '{vp.Name}': {detailElems.Count} detail elements");

                if (isElevOrSection)
                {
                    var catCounts = new Dictionary<string, int>();

                    foreach (var eid in detailElems)
                    {
                        var el = doc.GetElement(eid);
                        // Elements without a category are counted under their .NET type name. A
                        // missing element is counted under "?".
                        var text = el?.Category == null ? el?.GetType().Name : el.Category.Name;
                        var catName = text ?? "?";
                        if (!catCounts.ContainsKey(catName)) catCounts[catName] = 0;

                        catCounts[catName] = checked(catCounts[catName] + 1);
                    }

                    Logger.LogInfo($"{"RdoConverterService"}.{"CollectViewDetailElements"}: [ELEV-DIAG] COLLECT [{targetOptionName}] '{vp.Name}': {string.Join(", ", catCounts.Select(kv => $"{kv.Key}={kv.Value}"))}");
                }

                // Keyed by UniqueId, so a later pass such as the spot dimension pass can merge
                // into the same list.
                perViewDetailIds[vp.UniqueId] = detailElems;
            }

            tx.Commit();
        }
    }

    /// <summary>
    ///     Determines whether a detail element should be included in the collected set.
    /// </summary>
    /// <param name="e">Element to evaluate.</param>
    /// <param name="vp">Owning view.</param>
    /// <param name="vpIsElevOrSection">True if view is Elevation or Section type.</param>
    /// <param name="origOptId">Original option visibility ID on the view.</param>
    /// <param name="eligibleSet">Eligible element IDs from Model Collection.</param>
    /// <param name="seenAcrossViews">Element IDs already seen across other views.</param>
    /// <param name="sourceBb">Source document bounding box for spatial filtering.</param>
    /// <param name="viewsNeedingReexpose">Set to add view unique ID when a spot annotation is included.</param>
    /// <returns>True if the element should be included.</returns>
    private static bool ShouldIncludeElement(DB.Element e, DB.View vp, bool vpIsElevOrSection, DB.ElementId origOptId, HashSet<DB.ElementId> eligibleSet, HashSet<DB.ElementId> seenAcrossViews, DB.BoundingBoxXYZ sourceBb, HashSet<string> viewsNeedingReexpose)
    {
        Logger.LogDebug($"{"RdoConverterService"}.{"ShouldIncludeElement"}");
        // Pinned elements are always excluded, whatever their category.
        if (e == null || !e.IsValidObject || e.Pinned) return false;

        if (e.Category == null) return false;

        // Plan views keep only view-owned elements; elevations and sections also accept model
        // elements visible in the view.
        if (!vpIsElevOrSection && e.OwnerViewId != vp.Id)
            return false;

        var biCat = e.Category.BuiltInCategory;

        // Spot annotations are accepted before the dedup, category and bounding-box checks, so
        // they are kept in every view they appear in. The view is flagged so the option can be
        // exposed again when the copy runs.
        if (biCat == DB.BuiltInCategory.OST_SpotSlopes || biCat == DB.BuiltInCategory.OST_SpotElevations || biCat == DB.BuiltInCategory.OST_SpotCoordinates)
        {
            viewsNeedingReexpose.Add(vp.UniqueId);
            return true;
        }

        var hasSpecificOption = origOptId != null && origOptId != DB.ElementId.InvalidElementId;
        // Plan views with no specific option share elements across views, so an element already
        // claimed by an earlier plan view is skipped here; this makes view order matter, and the
        // prefix-first ordering decides which view keeps it. Elevations, sections and
        // option-specific views never take part in this dedup.
        if (!hasSpecificOption && !vpIsElevOrSection && !seenAcrossViews.Add(e.Id))
            return false;

        // Any element whose runtime type name contains "Sketch", in any case, is dropped.
        if (e.GetType().Name.IndexOf("Sketch", StringComparison.OrdinalIgnoreCase) >= 0) return false;

        if (biCat == DB.BuiltInCategory.OST_VolumeOfInterest || biCat == DB.BuiltInCategory.OST_Cameras || biCat == DB.BuiltInCategory.OST_RoomSeparationLines)
            return false;

        var catName = e.Category.Name;
        // These are compared by localized category name, so they only match where the category
        // carries exactly this name.
        if (catName == "Railing Tags" || catName == "Stair Tread/Riser Numbers") return false;

        if (biCat == DB.BuiltInCategory.OST_RoomTags || biCat == DB.BuiltInCategory.OST_Levels || biCat == DB.BuiltInCategory.OST_CLines)
            return false;

        if (e is DB.ReferencePlane) return false;

        if (biCat == DB.BuiltInCategory.OST_Grids) return false;

        // An element counts as an annotation if it is in one of these categories or in any
        // Annotation-type category. Model categories are excluded from here on.
        var isAnnotation = biCat == DB.BuiltInCategory.OST_Dimensions
                           || biCat == DB.BuiltInCategory.OST_DoorTags
                           || biCat == (DB.BuiltInCategory)(-2005001)
                           || biCat == (DB.BuiltInCategory)(-2005013)
                           || biCat == (DB.BuiltInCategory)(-2005022)
                           || biCat == (DB.BuiltInCategory)(-2005009)
                           || biCat == DB.BuiltInCategory.OST_GenericAnnotation
                           || biCat == DB.BuiltInCategory.OST_Lines
                           || biCat == DB.BuiltInCategory.OST_WindowTags
                           || biCat == (DB.BuiltInCategory)(-2005029)
                           || biCat == (DB.BuiltInCategory)(-2005003)
                           || biCat == (DB.BuiltInCategory)(-2005004)
                           || biCat == DB.BuiltInCategory.OST_DetailComponents
                           || biCat == (DB.BuiltInCategory)(-2005028)
                           || biCat == (DB.BuiltInCategory)(-2009514)
                           || e.Category.CategoryType == DB.CategoryType.Annotation;
        if (!isAnnotation) return false;

        if (e is DB.IndependentTag tag)
        {
            // On plan views, a tag is kept only if at least one of its tagged local elements is
            // eligible. A failure to resolve the tags excludes the tag.
            if (vpIsElevOrSection) return true;

            try
            {
                var taggedIds = tag.GetTaggedLocalElementIds();
                return taggedIds != null && taggedIds.Any(id => eligibleSet.Contains(id));
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogInfo($"{"RdoConverterService"}.{"ShouldIncludeElement"}: Skipped tag Id={e.Id.Value} in view '{vp.Name}' — could not resolve tagged element IDs — {ex.Message}");
                ProjectData.ClearProjectError();
                return false;
            }
        }

        if (e is DB.Dimension dimension)
        {
            // On plan views, a dimension is kept only if it has at least one non-null reference
            // and every reference points to an eligible element. A dimension with no references is
            // dropped.
            if (vpIsElevOrSection) return true;
            if (dimension.References == null) return false;

            var allReferencesEligible = true;
            var hasReference = false;
            foreach (DB.Reference dimRef in dimension.References)
            {
                if (dimRef == null) continue;

                hasReference = true;
                if (!eligibleSet.Contains(dimRef.ElementId))
                {
                    allReferencesEligible = false;
                    break;
                }
            }

            return hasReference && allReferencesEligible;
        }

        if (vpIsElevOrSection) return true;

        // Other plan annotations are kept only if their view-space box strictly overlaps the
        // source box in X and Y. Z is ignored, and boxes that only touch at an edge are excluded.
        var bb = e.get_BoundingBox(vp);
        if (bb == null) return false;

        return bb.Max.X > sourceBb.Min.X && bb.Min.X < sourceBb.Max.X && bb.Max.Y > sourceBb.Min.Y && bb.Min.Y < sourceBb.Max.Y;
    }

    /// <summary>
    ///     Direct pass for SpotDimension elements.
    ///     Adds each SpotDimension owned by a collected view whose first resolvable reference is
    ///     unresolved, eligible, or part of the Main Model to that view's detail list.
    /// </summary>
    /// <param name="ctx">Shared context — reads Doc, TargetOptionName, ModelCollection.MainModelElemIds.</param>
    /// <param name="planViews">Plan views to match SpotDimension owner views against.</param>
    /// <param name="elevationViews">Elevation/section views to match against.</param>
    /// <param name="eligibleSet">Eligible element IDs from Model Collection.</param>
    /// <param name="perViewDetailIds">Per-view element ID dictionary to merge into.</param>
    /// <param name="viewsNeedingReexpose">View unique IDs to add if new SpotDimensions found.</param>
    private static void CollectSpotDimensions(RdoConvertContext ctx, List<DB.View> planViews, List<DB.View> elevationViews, HashSet<DB.ElementId> eligibleSet, Dictionary<string, List<DB.ElementId>> perViewDetailIds, HashSet<string> viewsNeedingReexpose)
    {
        Logger.LogDebug($"{"RdoConverterService"}.{"CollectSpotDimensions"}");
        var doc = ctx.Inputs.Doc;
        var targetOptionName = ctx.Inputs.TargetOptionName;
        var mainModelElemIds = ctx.ModelCollection.MainModelElemIds;
        Logger.LogInfo($"{"RdoConverterService"}.{"CollectSpotDimensions"}: [{targetOptionName}] Running SpotDimension direct pass");
        // Views are indexed by element id so each spot dimension can find its owner view. Spots
        // owned by views outside the two lists are ignored.
        var viewByOwnerId = new Dictionary<DB.ElementId, DB.View>();
        foreach (var vp in planViews) viewByOwnerId[vp.Id] = vp;
        foreach (var vp in elevationViews) viewByOwnerId[vp.Id] = vp;
        var spotDimAdded = 0;
        IEnumerator<DB.Element> enumerator = default;

        try
        {
            enumerator = new DB.FilteredElementCollector(doc).OfClass(typeof(DB.SpotDimension)).WhereElementIsNotElementType()
                .ToElements().GetEnumerator();

            while (enumerator.MoveNext())
            {
                var spotDimension = enumerator.Current;
                if (spotDimension == null || !spotDimension.IsValidObject) continue;

                var ownerViewId = spotDimension.OwnerViewId;
                if (ownerViewId == DB.ElementId.InvalidElementId) continue;

                if (!viewByOwnerId.ContainsKey(ownerViewId)) continue;

                DB.View targetView = viewByOwnerId[ownerViewId];
                DB.ElementId refElemId = DB.ElementId.InvalidElementId;

                try
                {
                    // Only the first reference with a valid element id is used. If there is none,
                    // or reading the references throws, the id stays InvalidElementId, and such a
                    // spot is still included.
                    if (spotDimension is DB.Dimension { References: not null } spotDimension2)
                        foreach (DB.Reference spotDimRef in spotDimension2.References)
                        {
                            if (spotDimRef == null) continue;
                            if (spotDimRef.ElementId == DB.ElementId.InvalidElementId) continue;

                            refElemId = spotDimRef.ElementId;
                            break;
                        }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Logger.LogInfo($"{"RdoConverterService"}.{"CollectSpotDimensions"}: SpotDimension Id={spotDimension.Id.Value} — could not resolve references — {ex.Message}");
                    ProjectData.ClearProjectError();
                }

                // A spot is kept when its reference could not be resolved, points to an eligible
                // element, or points to a Main Model element.
                var unresolvedOrEligible = refElemId == DB.ElementId.InvalidElementId || refElemId == null || eligibleSet.Contains(refElemId);
                var referencesMMElement = mainModelElemIds.Contains(refElemId);
                if (!unresolvedOrEligible && !referencesMMElement) continue;

                var vpUid = targetView.UniqueId;
                // A view the first pass skipped for lack of elements can still get an entry here,
                // which raises ViewsAttempted later.
                if (!perViewDetailIds.ContainsKey(vpUid)) perViewDetailIds[vpUid] = [];

                // The Contains check stops a spot already collected by the per-view pass from
                // being added twice. Only spots that are actually new are counted and flag their
                // view for re-exposure.
                if (!perViewDetailIds[vpUid].Contains(spotDimension.Id))
                {
                    perViewDetailIds[vpUid].Add(spotDimension.Id);
                    viewsNeedingReexpose.Add(vpUid);
                    spotDimAdded = checked(spotDimAdded + 1);
                }
            }
        }
        finally
        {
            enumerator?.Dispose();
        }

        Logger.LogInfo($"{"RdoConverterService"}.{"CollectSpotDimensions"}: [{targetOptionName}] SpotDimension direct pass added {spotDimAdded} spot elements across views");
    }

    /// <summary>
    ///     Writes collection results into the shared context.
    /// </summary>
    /// <param name="ctx">Shared context — writes DetailCollection.</param>
    /// <param name="planViews">Plan and ceiling views collected.</param>
    /// <param name="elevationViews">Elevation and section views collected.</param>
    /// <param name="perViewDetailIds">Detail element IDs per view.</param>
    /// <param name="seenAcrossViews">Element IDs seen across multiple views.</param>
    /// <param name="eligibleSet">Eligible element ID set.</param>
    /// <param name="viewsNeedingReexpose">View IDs needing option re-expose.</param>
    /// <param name="doSpecificViewUniqueIds">View unique IDs where visibility was set to specific option.</param>
    private static void StoreCollectionResults(RdoConvertContext ctx, List<DB.View> planViews, List<DB.View> elevationViews, Dictionary<string, List<DB.ElementId>> perViewDetailIds, HashSet<DB.ElementId> seenAcrossViews, HashSet<DB.ElementId> eligibleSet, HashSet<string> viewsNeedingReexpose, HashSet<string> doSpecificViewUniqueIds)
    {
        Logger.LogDebug($"{"RdoConverterService"}.{"StoreCollectionResults"}");
        ctx.DetailCollection.PlanViews = planViews;
        ctx.DetailCollection.ElevationViews = elevationViews;
        ctx.DetailCollection.PerViewDetailIds = perViewDetailIds;
        ctx.DetailCollection.SeenAcrossViews = seenAcrossViews;
        ctx.DetailCollection.EligibleSet = eligibleSet;
        ctx.DetailCollection.ViewsNeedingReexpose = viewsNeedingReexpose;
        ctx.DetailCollection.DoSpecificViewUniqueIds = doSpecificViewUniqueIds;

        // Counted after the spot pass has merged in, so this is the number of views with at least
        // one collected element.
        ctx.Inputs.Result.ViewsAttempted = perViewDetailIds.Count;
        ctx.Inputs.Result.ModelElementsAttempted = ctx.ModelCollection.DesignOptionElemIds.Count;
    }

    /// <summary>
    ///     Copies design option and main model elements to the destination document.
    /// </summary>
    /// <param name="ctx">Shared context — reads collections, writes CopiedModelIds and CopiedMMIds.</param>
    private static void CopyModelElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{"RdoConverterService"}.{"CopyModelElements"}");
        var doc = ctx.Inputs.Doc;
        var destDoc = ctx.Inputs.DestDoc;
        var targetOptionName = ctx.Inputs.TargetOptionName;
        var designOptionElemIds = ctx.ModelCollection.DesignOptionElemIds;
        var mainModelElemIds = ctx.ModelCollection.MainModelElemIds;
        var copyTransform = ctx.Transform.CopyTransform;
        var result = ctx.Inputs.Result;

        ctx.Inputs.StepCallback?.Invoke("Copying elements to _GarbeRen…", 4);

        LogTypeBreakdown(doc, mainModelElemIds, "MainModel");
        LogTypeBreakdown(doc, designOptionElemIds, "DesignOption");

        var copiedModelIds = new List<DB.ElementId>();
        // The design option elements are copied before the Main Model elements, and both write
        // into the shared copiedModelIds list.
        CopyDesignOptionElements(doc, destDoc, designOptionElemIds, copyTransform, targetOptionName, copiedModelIds);

        var copiedMMIds = new List<DB.ElementId>();
        var mmCopied = 0;
        var mmSkippedPinned = 0;
        CopyMainModelElements(doc, destDoc, mainModelElemIds, copyTransform, targetOptionName, copiedModelIds, copiedMMIds, ref mmCopied, ref mmSkippedPinned);

        // copiedModelIds also receives the Main Model copies, which are subtracted so that
        // ModelElementsCopied reflects the design option elements. For example, 120 total minus 20
        // Main Model gives 100.
        result.ModelElementsCopied = checked(copiedModelIds.Count - copiedMMIds.Count);

        Logger.LogInfo($"{"RdoConverterService"}.{"CopyModelElements"}: [{targetOptionName}] Strip skipped — copied elements land in Main Model automatically (cross-doc copy behaviour)");
        // ModelElementsAttempted is written again with the same value set in
        // StoreCollectionResults.
        result.ModelElementsAttempted = designOptionElemIds.Count;
        DiagLogCopiedCentroids(destDoc, copiedModelIds, targetOptionName);
        ctx.Copy.CopiedModelIds = copiedModelIds;
        ctx.Copy.CopiedMMIds = copiedMMIds;
    }

    /// <summary>
    ///     Logs a count of elements by type for a given element set.
    /// </summary>
    /// <param name="doc">Document to look up elements in.</param>
    /// <param name="elementIds">Element IDs to count by type.</param>
    /// <param name="label">Label for the log entry.</param>
    private static void LogTypeBreakdown(DB.Document doc, List<DB.ElementId> elementIds, string label)
    {
        Logger.LogDebug($"{"RdoConverterService"}.{"LogTypeBreakdown"}");
        var countByType = new Dictionary<string, int>();

        foreach (var id in elementIds)
        {
            var element = doc.GetElement(id);
            // Ids that no longer resolve in doc are left out of the breakdown.
            if (element == null) continue;

            var typeName = element.GetType().Name;
            if (!countByType.ContainsKey(typeName)) countByType[typeName] = 0;

            countByType[typeName] = checked(countByType[typeName] + 1);
        }

        // Types are listed with the most frequent first. An empty input logs only the label.
        Logger.LogInfo($"{"RdoConverterService"}.{"LogTypeBreakdown"}: {label} type breakdown: " + string.Join(", ", from kvp in countByType orderby kvp.Value descending select $"{kvp.Key}={kvp.Value}"));
    }
}
