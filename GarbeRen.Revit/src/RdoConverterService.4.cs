using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.Revit.DB;
using GarbeRen.Logging;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Converts a Revit Design Option (RDO) into a standalone single-option Revit file.
    /// </summary>
    public partial class RdoConverterService
    {
        #region Revit Element Collection and Validation

        /// <summary>
        /// The ref lists are overwritten, not appended to. Templates are excluded. The returned
        /// list has all plan views first, then elevation and section views.
        /// </summary>
        private static List<View> GetSourceViews(Document doc, ref List<View> planViews, ref List<View> elevationViews)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(GetSourceViews)}");

            // Plan views
            planViews = new FilteredElementCollector(doc)
                .OfClass(typeof(ViewPlan))
                .Cast<View>()
                .Where(v => !v.IsTemplate)
                .ToList();

            // Elevation and section views
            elevationViews = new FilteredElementCollector(doc)
                .OfClass(typeof(ViewSection))
                .Cast<View>()
                .Where(v => !v.IsTemplate &&
                        (v.ViewType == ViewType.Elevation || v.ViewType == ViewType.Section))
                .Cast<View>()
                .ToList();

            // Combine all views
            var allViews = new List<View>(planViews);
            allViews.AddRange(elevationViews);

            return allViews;
        }

        /// <summary>
        /// Reorders the source view list so FacadeWinningDivision elevation views are processed
        /// last. Revit resolves cross-view conflicts on the same wall by making the LAST copied
        /// element visible and giving the earlier copies unique names — so placing elevations
        /// last guarantees footing views never shadow them.
        /// In multi-facade specs only the winning option's views carry the
        /// FacadeWinningDivision prefix; other facades' F#-prefixed views sort before footings.
        /// When no prefix is found the original order is returned unchanged.
        /// </summary>
        private static List<View> OrderSourceViews(List<View> sourceViews, string facadeWinningPrefix)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(OrderSourceViews)}");

            // Returns the same list instance, not a copy. Changes to the result also change the
            // caller's list.
            if (string.IsNullOrEmpty(facadeWinningPrefix))
                return sourceViews;

            // Views whose name contains the prefix anywhere get key 1 and sort after all others.
            // Each group is then ordered by name. Example with prefix "X": "C", "Xb", "A" become
            // "A", "C", "Xb".
            return sourceViews
                .OrderBy(v => v.Name.Contains(facadeWinningPrefix) ? 1 : 0)
                .ThenBy(v => v.Name)
                .ToList();
        }
        #endregion

        #region Collector Helpers

        /// <summary>
        /// For each source view, reads the design option shown in the view via
        /// VIEWER_OPTION_VISIBILITY, then temporarily overrides it to the target option so the
        /// target option's elements are included in the per-view detail element lists.
        /// </summary>
        private static void CollectViewDetailElements(
            RdoConvertContext ctx,
            List<View> sourceViews,
            HashSet<ElementId> eligibleSet,
            HashSet<ElementId> seenAcrossViews,
            Dictionary<string, List<ElementId>> perViewDetailIds,
            HashSet<string> viewsNeedingReexpose,
            HashSet<string> doSpecificViewUniqueIds)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CollectViewDetailElements)}");

            Document doc = ctx.Inputs.Doc;
            DesignOption targetOption = ctx.Inputs.TargetOption;
            string targetOptionName = ctx.Inputs.TargetOptionName;
            BoundingBoxXYZ sourceBb = ctx.ModelCollection.SourceBb;

            // Expose the target design option's elements in every source view.
            // Saves the original VIEWER_OPTION_VISIBILITY param, temporarily overrides it to
            // the target option, collects, then restores the original. Records which views
            // show a specific design option.
            using (Transaction t = new(doc, "RDO: Expose Design Option for collection"))
            {
                t.Start();
                foreach (View vp in sourceViews)
                {
                    // DIAG(3): capture VIEWER_OPTION_VISIBILITY state before override
                    Parameter optVisParam = vp.get_Parameter(BuiltInParameter.VIEWER_OPTION_VISIBILITY);
                    ElementId origOptId = ElementId.InvalidElementId; // sentinel: nothing to restore
                    bool didSet = false;

                    // When the parameter is missing or read-only, origOptId stays
                    // InvalidElementId. ShouldIncludeElement then treats the view as showing no
                    // option, so the cross-view dedup applies to it.
                    if (optVisParam != null && !optVisParam.IsReadOnly)
                    {
                        origOptId = optVisParam.AsElementId();
                        // Reads the view's own option before the override, so
                        // doSpecificViewUniqueIds reflects the source state, not the target
                        // option.
                        if (origOptId != null && origOptId != ElementId.InvalidElementId)
                            doSpecificViewUniqueIds.Add(vp.UniqueId);

                        try
                        {
                            // If Set or Regenerate throws, didSet stays false and no restore is
                            // attempted for this view.
                            optVisParam.Set(targetOption.Id);
                            // Regenerate so the view-scoped collector below sees the target
                            // option's elements under the new visibility.
                            doc.Regenerate();
                            didSet = true;
                        }
                        catch (Exception exOpt)
                        {
                            // Param not applicable to this view or set was rejected — continue
                            // with unmodified view state.
                            Logger.LogInfo(string.Format("{0}.{1}: Failed to set VIEWER_OPTION_VISIBILITY on view — {2}", nameof(RdoConverterService), nameof(CollectViewDetailElements), exOpt.Message));
                        }
                    }

                    // Classify view type once; used by the element filter and to apply
                    // the F*_ proxy rule for elevation/section views.
                    bool isElevSect = vp.ViewType == ViewType.Elevation || vp.ViewType == ViewType.Section;

                    // Facade sources: only keep elevation/section views whose name starts with
                    // F\d+_ (the facade proxy views).
                    if (isElevSect && ctx.Inputs.IsFacadeSource &&
                        !Regex.IsMatch(vp.Name, @"^F\d+_"))
                    {
                        // Restore param before continuing on view types we won't process
                        if (didSet)
                        {
                            // All views share one transaction that is committed at the end.
                            // Without this restore, a skipped view would keep the target option
                            // after commit.
                            try { optVisParam.Set(origOptId); }
                            catch (Exception exRstSkip)
                            {
                                Logger.LogInfo(string.Format("{0}.{1}: Could not restore option visibility param on skipped facade view '{2}' — {3}", nameof(RdoConverterService), nameof(CollectViewDetailElements), vp.Name, exRstSkip.Message));
                            }
                        }
                        continue;
                    }

                    var viewElemIds = new List<ElementId>();
                    // The collector runs while the override is active. The restore below must come
                    // after it, not before.
                    foreach (Element e in new FilteredElementCollector(doc, vp.Id).WhereElementIsNotElementType().ToElements())
                    {
                        if (ShouldIncludeElement(e, vp, isElevSect, origOptId, eligibleSet, seenAcrossViews, sourceBb, viewsNeedingReexpose))
                            viewElemIds.Add(e.Id);
                    }

                    // Restore original VIEWER_OPTION_VISIBILITY before processing the next view
                    if (didSet)
                    {
                        try { optVisParam.Set(origOptId); }
                        catch (Exception exRestore)
                        {
                            Logger.LogInfo(string.Format("{0}.{1}: Could not restore option visibility param on view '{2}' — {3}", nameof(RdoConverterService), nameof(CollectViewDetailElements), vp.Name, exRestore.Message));
                        }
                    }

                    // Views with no collected elements get no entry in perViewDetailIds, so they
                    // do not count toward ViewsAttempted.
                    if (viewElemIds.Count > 0)
                    {
                        Logger.LogInfo(string.Format("{0}.{1}: [{2}]   ", nameof(RdoConverterService), nameof(CollectViewDetailElements), targetOptionName) + $"View '{vp.Name}': {viewElemIds.Count} detail elements");
                        if (isElevSect)
                        {
                            // DIAG(6): category breakdown of elevation/section elements
                            var typeBreakdown = new Dictionary<string, int>();
                            foreach (ElementId id in viewElemIds)
                            {
                                Element el = doc.GetElement(id);
                                // Falls back from the category name to the CLR type name, then to
                                // "?", so elements without a category are still counted.
                                string cat = el?.Category?.Name ?? el?.GetType().Name ?? "?";
                                if (!typeBreakdown.ContainsKey(cat)) typeBreakdown[cat] = 0;
                                typeBreakdown[cat]++;
                            }
                            Logger.LogInfo(string.Format("[ELEV-DIAG] COLLECT [{0}] '{1}': {2}", targetOptionName, vp.Name,
                                string.Join(", ", typeBreakdown.Select(kv => $"{kv.Key}={kv.Value}"))));
                        }
                        // Keyed by view UniqueId. CollectSpotDimensions later appends to the same
                        // list.
                        perViewDetailIds[vp.UniqueId] = viewElemIds;
                    }
                }
                // The commit persists the restored values. A view whose restore failed keeps the
                // target option.
                t.Commit();
            }
        }

        /// <summary>
        /// Applies the full set of eligibility checks to a single element found in a source view.
        /// Returns true when the element should be included in the copy list;
        /// as a side-effect, adds to viewsNeedingReexpose for views holding spot dimensions.
        /// </summary>
        private static bool ShouldIncludeElement(
            Element e,
            View vp,
            bool vpIsElevOrSection,
            ElementId origOptId,
            HashSet<ElementId> eligibleSet,
            HashSet<ElementId> seenAcrossViews,
            BoundingBoxXYZ sourceBb,
            HashSet<string> viewsNeedingReexpose)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ShouldIncludeElement)}");

            // Pinned elements are rejected before the spot-dimension check, so pinned spots are
            // never kept by this method.
            if (e == null || !e.IsValidObject || e.Pinned)
                return false;
            if (e.Category == null)
                return false;

            // For plan views, skip elements owned by a different view
            // For elevations/sections, include all elements in the view
            if (!vpIsElevOrSection && e.OwnerViewId != vp.Id)
                return false;

            // Spot dimensions are always kept; their view is flagged for re-exposure.
            BuiltInCategory cat = e.Category.BuiltInCategory;
            // This runs before the dedup and all category filters. A spot is kept in every view
            // that shows it, even when it is already seen elsewhere.
            if (cat == BuiltInCategory.OST_SpotSlopes ||
                cat == BuiltInCategory.OST_SpotElevations ||
                cat == BuiltInCategory.OST_SpotCoordinates)
            {
                viewsNeedingReexpose.Add(vp.UniqueId);
                return true;
            }

            // Plan views without a design option of their own: dedup across views so
            // elements seen in one view aren't re-copied from another.
            if ((origOptId == null || origOptId == ElementId.InvalidElementId) &&
                !vpIsElevOrSection)
            {
                // seenAcrossViews.Add marks the element as seen even when a later filter in this
                // method rejects it. Whichever plan view comes first in sourceViews claims the
                // element, and later plan views never see it again. Elevation and section views
                // and plan views showing a design option bypass this dedup.
                if (!seenAcrossViews.Add(e.Id)) return false;
            }

            // Type-name pattern filter.
            string typeName = e.GetType().Name;

            // Skip sketch-based elements.
            if (typeName.IndexOf("Sketch", StringComparison.OrdinalIgnoreCase) >= 0)
                return false;

            // Skip scope boxes, cameras and room separation lines.
            if (cat == BuiltInCategory.OST_VolumeOfInterest)
                return false;
            if (cat == BuiltInCategory.OST_Cameras)
                return false;
            if (cat == BuiltInCategory.OST_RoomSeparationLines)
                return false;

            // Skip railing tags and stair tread/riser numbers.
            if (e.Category.Name == "Railing Tags" || e.Category.Name == "Stair Tread/Riser Numbers")
                return false;

            // Skip room tags, levels, reference planes and grids.
            if (cat == BuiltInCategory.OST_RoomTags) return false;
            if (cat == BuiltInCategory.OST_Levels) return false;
            if (cat == BuiltInCategory.OST_CLines) return false;
            if (e is ReferencePlane) return false;
            if (cat == BuiltInCategory.OST_Grids) return false;

            // Detail-element guard: dimensions, tags, detail lines, detail components,
            // generic annotations and any other annotation-type category.
            bool isDetailCategory = cat == BuiltInCategory.OST_Dimensions
                               || cat == BuiltInCategory.OST_DoorTags
                               || cat == BuiltInCategory.OST_GenericModelTags
                               || cat == BuiltInCategory.OST_FurnitureTags
                               || cat == BuiltInCategory.OST_SpecialityEquipmentTags
                               || cat == BuiltInCategory.OST_CaseworkTags
                               || cat == BuiltInCategory.OST_GenericAnnotation
                               || cat == BuiltInCategory.OST_Lines
                               || cat == BuiltInCategory.OST_KeynoteTags
                               || cat == BuiltInCategory.OST_MultiCategoryTags
                               || cat == BuiltInCategory.OST_LightingFixtureTags
                               || cat == BuiltInCategory.OST_ElectricalFixtureTags
                               || cat == BuiltInCategory.OST_DetailComponents
                               || cat == BuiltInCategory.OST_ElectricalEquipmentTags
                               || cat == BuiltInCategory.OST_StructuralFramingTags
                               || e.Category.CategoryType == CategoryType.Annotation;
            // Everything that reaches this point but is not a detail or annotation category is
            // rejected. This includes model elements in elevation and section views.
            if (!isDetailCategory) return false;

            if (e is IndependentTag tag)
            {
                // Elevation/section views: copy all tags.
                if (vpIsElevOrSection) return true;

                // Plan views: copy a tag only when it references at least one element
                // in eligibleSet.
                try
                {
                    ICollection<ElementId> taggedIds = tag.GetTaggedLocalElementIds();
                    // One eligible tagged element is enough. A null or empty tagged set excludes
                    // the tag.
                    return taggedIds != null && taggedIds.Any(id => eligibleSet.Contains(id));
                }
                catch (Exception tagEx)
                {
                    Logger.LogInfo(string.Format("{0}.{1}: Skipped tag Id={2} in view '{3}' — could not resolve tagged element IDs — {4}", nameof(RdoConverterService), nameof(ShouldIncludeElement), e.Id.Value, vp.Name, tagEx.Message));
                    return false; // cannot resolve tagged elements — skip
                }
            }

            // Spot dimensions are also Dimensions, but they have already returned above. This
            // branch sees the other dimension kinds.
            if (e is Dimension old)
            {
                // Elevation and section views: copy all dimensions — no reference filtering.
                if (vpIsElevOrSection) return true;

                // Plan views: only admit a dimension when every reference it carries is
                // in eligibleSet.
                if (old.References == null) return false;
                // Null references are ignored. A dimension whose references are all null is
                // rejected because anyDirectRef stays false. Example: refs {A eligible, B not} →
                // false.
                bool anyDirectRef = false;
                bool allRefsEligible = true;
                foreach (Reference r in old.References)
                {
                    if (r == null) continue;
                    anyDirectRef = true;
                    if (!eligibleSet.Contains(r.ElementId)) { allRefsEligible = false; break; }
                }
                return anyDirectRef && allRefsEligible;
            }

            // Bounding-box fallback for all other copyable elements.
            // Elevation/section views: no spatial filtering — accept all elements.
            if (vpIsElevOrSection) return true;

            // Plan views: elements within or overlapping source property bounding box.
            BoundingBoxXYZ bb = e.get_BoundingBox(vp);
            // Elements with no bounding box in this view are excluded.
            if (bb == null) return false;
            // XY overlap only; Z is ignored. The comparisons are strict, so an element whose Max.X
            // equals sourceBb.Min.X only touches the edge and is excluded.
            return bb.Max.X > sourceBb.Min.X && bb.Min.X < sourceBb.Max.X &&
                   bb.Max.Y > sourceBb.Min.Y && bb.Min.Y < sourceBb.Max.Y;
        }

        /// <summary>
        /// Direct FilteredElementCollector pass for SpotDimension elements.
        /// Runs AFTER the per-view pass so it catches spots missed there.
        /// Each found spot is added to its owner view's entry in perViewDetailIds.
        /// A spot is skipped when its first reference is an element that is NOT already
        /// in eligibleSet AND NOT in the Main Model element list.
        /// </summary>
        private static void CollectSpotDimensions(
            RdoConvertContext ctx,
            List<View> planViews,
            List<View> elevationViews,
            HashSet<ElementId> eligibleSet,
            Dictionary<string, List<ElementId>> perViewDetailIds,
            HashSet<string> viewsNeedingReexpose)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CollectSpotDimensions)}");

            Document doc = ctx.Inputs.Doc;
            string targetOptionName = ctx.Inputs.TargetOptionName;
            List<ElementId> mmIds = ctx.ModelCollection.MainModelElemIds;

            Logger.LogInfo(string.Format("{0}.{1}: [{2}] Running SpotDimension direct pass", nameof(RdoConverterService), nameof(CollectSpotDimensions), targetOptionName));
            // Build quick lookup: view ElementId → View object (covers plan + elevation)
            var viewById = new Dictionary<ElementId, View>();
            foreach (ViewPlan vp in planViews) viewById[vp.Id] = vp;
            // This includes every elevation and section view, so on facade sources spots can be
            // added for views the per-view pass skipped by name. This pass does not check Pinned.
            foreach (View vp in elevationViews) viewById[vp.Id] = vp;

            int checkedCount = 0;
            foreach (Element e in new FilteredElementCollector(doc)
                .OfClass(typeof(SpotDimension))
                .WhereElementIsNotElementType()
                .ToElements())
            {
                if (e == null || !e.IsValidObject) continue;

                ElementId ownerViewId = e.OwnerViewId;
                if (ownerViewId == ElementId.InvalidElementId) continue;
                // Only spots owned by one of the given plan or elevation views are considered.
                // Model-owned spots have an invalid owner and are skipped above.
                if (!viewById.ContainsKey(ownerViewId)) continue; // not in one of our source views

                View sourceView = viewById[ownerViewId];

                // Inspect this spot's reference elements
                ElementId firstRefId = ElementId.InvalidElementId;
                try
                {
                    // Only the first reference with a valid id is checked. Later references never
                    // affect the decision.
                    if (e is Dimension dim && dim.References != null)
                    {
                        foreach (Reference r in dim.References)
                        {
                            if (r != null && r.ElementId != ElementId.InvalidElementId)
                            {
                                firstRefId = r.ElementId;
                                break;
                            }
                        }
                    }
                }
                catch (Exception exRef)
                {
                    Logger.LogInfo(string.Format("{0}.{1}: SpotDimension Id={2} — could not resolve references — {3}", nameof(RdoConverterService), nameof(CollectSpotDimensions), e.Id.Value, exRef.Message));
                }

                // Skip if referencing an element NOT already claimed
                bool isKnownEligible = firstRefId == ElementId.InvalidElementId
                    || firstRefId == null
                    || eligibleSet.Contains(firstRefId)
                    || mmIds.Contains(firstRefId);
                // A spot whose reference could not be resolved, including after an exception,
                // keeps firstRefId invalid and is accepted.
                if (!isKnownEligible) continue;

                // Add to per-view map (dedup)
                string viewKey = sourceView.UniqueId;
                if (!perViewDetailIds.ContainsKey(viewKey))
                    perViewDetailIds[viewKey] = new List<ElementId>();

                // A linear List lookup keeps spots that the per-view pass already added from being
                // entered twice. checkedCount and viewsNeedingReexpose change only for new
                // entries.
                if (!perViewDetailIds[viewKey].Contains(e.Id))
                {
                    perViewDetailIds[viewKey].Add(e.Id);
                    viewsNeedingReexpose.Add(viewKey);
                    checkedCount++;
                }
            }

            Logger.LogInfo(string.Format("{0}.{1}: [{2}] SpotDimension direct pass added {3} spot elements across views", nameof(RdoConverterService), nameof(CollectSpotDimensions), targetOptionName, checkedCount));
        }

        private static void StoreCollectionResults(
            RdoConvertContext ctx,
            List<View> planViews,
            List<View> elevationViews,
            Dictionary<string, List<ElementId>> perViewDetailIds,
            HashSet<ElementId> seenAcrossViews,
            HashSet<ElementId> eligibleSet,
            HashSet<string> viewsNeedingReexpose,
            HashSet<string> doSpecificViewUniqueIds)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(StoreCollectionResults)}");

            ctx.DetailCollection.PlanViews = planViews;
            ctx.DetailCollection.ElevationViews = elevationViews;
            ctx.DetailCollection.PerViewDetailIds = perViewDetailIds;
            ctx.DetailCollection.SeenAcrossViews = seenAcrossViews;
            ctx.DetailCollection.EligibleSet = eligibleSet;
            ctx.DetailCollection.ViewsNeedingReexpose = viewsNeedingReexpose;
            ctx.DetailCollection.DoSpecificViewUniqueIds = doSpecificViewUniqueIds;

            // Counts views with at least one collected element, after the spot pass has added its
            // entries.
            ctx.Inputs.Result.ViewsAttempted = perViewDetailIds.Count;
            // Set again from the same list in CopyModelElements.
            ctx.Inputs.Result.ModelElementsAttempted = ctx.ModelCollection.DesignOptionElemIds.Count;
        }
        #endregion

        #region Element Copy and Save

        private static void CopyModelElements(RdoConvertContext ctx)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CopyModelElements)}");

            // Pull all needed values from ctx
            Document doc = ctx.Inputs.Doc;
            Document destDoc = ctx.Inputs.DestDoc;
            string targetOptionName = ctx.Inputs.TargetOptionName;
            List<ElementId> designOptionElemIds = ctx.ModelCollection.DesignOptionElemIds;
            List<ElementId> mainModelElemIds = ctx.ModelCollection.MainModelElemIds;
            Transform copyTransform = ctx.Transform.CopyTransform;
            RdoConvertResult result = ctx.Inputs.Result;

            // A null callback is skipped. 4 is the step index reported to it.
            ctx.Inputs.StepCallback?.Invoke("Copying elements to _GarbeRen…", 4);

            // DIAG type breakdown of Pass 1 & 2
            LogTypeBreakdown(doc, mainModelElemIds, "MainModel");
            LogTypeBreakdown(doc, designOptionElemIds, "DesignOption");

            // Combined copy list: DO elements + Main Model elements.
            var modelCopyIds = new List<ElementId>();

            // Design-option elements are copied first, then main-model elements. Both append to
            // modelCopyIds.
            CopyDesignOptionElements(doc, destDoc, designOptionElemIds, copyTransform, targetOptionName, modelCopyIds);

            // Main Model elements (Pass 2)
            var mmNonModelIds = new List<ElementId>();
            int mmModelCount = 0, mmAnnotationCount = 0;
            // ModelElementsCopied below is modelCopyIds.Count minus mmNonModelIds.Count. Example:
            // 120 and 15 give 105.
            CopyMainModelElements(
                doc, destDoc, mainModelElemIds, copyTransform, targetOptionName,
                modelCopyIds, mmNonModelIds,
                ref mmModelCount, ref mmAnnotationCount);

            // Copied elements land in the Main Model automatically — no explicit strip step.
            result.ModelElementsCopied = modelCopyIds.Count - mmNonModelIds.Count;
            Logger.LogInfo(string.Format("{0}.{1}: [{2}] Strip skipped — copied elements land in Main Model automatically (cross-doc copy behaviour)", nameof(RdoConverterService), nameof(CopyModelElements), targetOptionName));
            result.ModelElementsAttempted = designOptionElemIds.Count;

            // DIAG copied centroids
            DiagLogCopiedCentroids(destDoc, modelCopyIds, targetOptionName);

            // Store copy phase results
            ctx.Copy.CopiedModelIds = modelCopyIds;
            // Stores only the main-model ids collected in mmNonModelIds, not all copied main-model
            // ids.
            ctx.Copy.CopiedMMIds = mmNonModelIds;
        }

        /// <summary>
        /// Groups by CLR type name, not category. Ids that no longer resolve are skipped without
        /// logging. The output is ordered by count descending, with ties kept in first-seen order.
        /// An empty list logs the label with nothing after it.
        /// </summary>
        private static void LogTypeBreakdown(Document doc, List<ElementId> elementIds, string label)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(LogTypeBreakdown)}");

            var breakdown = new Dictionary<string, int>();
            foreach (ElementId id in elementIds)
            {
                Element el = doc.GetElement(id);
                if (el == null) continue;
                string tn = el.GetType().Name;
                if (!breakdown.ContainsKey(tn)) breakdown[tn] = 0;
                breakdown[tn]++;
            }
            Logger.LogInfo(string.Format("{0}.{1}: {2} type breakdown: ", nameof(RdoConverterService), nameof(LogTypeBreakdown), label)
                + string.Join(", ", breakdown.OrderByDescending(kvp => kvp.Value).Select(kvp => $"{kvp.Key}={kvp.Value}")));
        }
        #endregion
    }
}
