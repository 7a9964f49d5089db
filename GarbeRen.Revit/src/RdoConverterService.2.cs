/*
 * Sorts source detail elements into two category groups and matches each source view to a view in
 * the destination document, then toggles view parameters inside short transactions around a copy
 * step. BuildDestViewLookups must fill its three caller-owned dictionaries before ResolveDestView
 * runs, because the matching chain (same UniqueId, exact name, normalised name or RenamedViewMap,
 * then level redirect) reads only those dictionaries besides the documents. Skips and failures are
 * tallied on ctx.Inputs.Result. The parameter helpers come in pairs: each setter hands its saved
 * state back through ref outputs or a bool so the matching restore can undo it later.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
    public partial class RdoConverterService
    {
        /// <summary>
        /// Both ref lists are replaced with new lists, so anything the caller passed in is dropped.
        /// An id with no element, an element without a category, or a failed category cast keeps
        /// the fallback -1, which is not in the set, so such ids land in hostAttachedIds.
        /// </summary>
        static void SplitElementsByCategory(Document doc, IList<ElementId> elementIds, string targetOptionName, ref List<ElementId> standaloneIds, ref List<ElementId> hostAttachedIds)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(SplitElementsByCategory)}");
            standaloneIds = new List<ElementId>();
            hostAttachedIds = new List<ElementId>();

#pragma warning disable CA1069
            // Two entries are given as raw numeric values rather than named members; membership in
            // this set alone decides the standalone group.
            var standaloneCategories = new HashSet<BuiltInCategory>
            {
                BuiltInCategory.OST_Lines,
                BuiltInCategory.OST_TextNotes,
                BuiltInCategory.OST_DetailComponents,
                (BuiltInCategory)(-2000190),
                (BuiltInCategory)(-2000077),
                BuiltInCategory.OST_GenericAnnotation
            };
#pragma warning restore CA1069

            foreach (ElementId id in elementIds)
            {
                Element e = doc.GetElement(id);
                BuiltInCategory cat = (BuiltInCategory)(-1);
                if (e?.Category != null)
                {
                    // A failure here is only logged at info level; cat stays -1 and the element is
                    // routed to the host-attached group.
                    try { cat = (BuiltInCategory)e.Category.Id.Value; }
                    catch (Exception ex) { Logger.LogInfo($"{nameof(RdoConverterService)}: [{targetOptionName}] Could not resolve BuiltInCategory for element Id={id.Value} — {ex.Message}"); }
                }
                if (standaloneCategories.Contains(cat)) standaloneIds.Add(id); else { hostAttachedIds.Add(id); }
            }
        }

        /// <summary>
        /// The dictionaries are filled, not cleared, and every insert is first-wins, so collector
        /// order decides which view keeps a duplicate exact or normalised name. The per-level map
        /// only takes non-template plans whose name does not match FacadePrefixPattern and whose
        /// parameter -1005001 is absent or holds no id. Among those, a plan replaces the stored one
        /// only on a strictly higher ScoreFloorPlanView. If the stored plan scores 2, a later plan
        /// on the same level scoring 3 replaces it, but a tie at 2 keeps the first.
        /// </summary>
        static void BuildDestViewLookups(Document destDoc, Dictionary<string, View> destViewByName, Dictionary<string, View> destViewByNormName, Dictionary<ElementId, ViewPlan> destMainFloorPlanByLevelId)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(BuildDestViewLookups)}");
#pragma warning disable IL2026
            foreach (View dv in new FilteredElementCollector(destDoc).OfClass(typeof(View)).Cast<View>())
            {
                // Views that are null, deleted or nameless are left out of all three maps.
                if (dv == null || !dv.IsValidObject) continue;
                string name = dv.Name;
                if (string.IsNullOrEmpty(name)) continue;
                if (!destViewByName.ContainsKey(name)) destViewByName[name] = dv;
                // Two names that normalise to the same key share one entry, held by whichever view
                // came first.
                var normalisedKey = RdoNamingService.NormaliseViewName(name);
                if (!destViewByNormName.ContainsKey(normalisedKey)) destViewByNormName[normalisedKey] = dv;

                if (dv is ViewPlan vp && !vp.IsTemplate)
                {
                    if (!FacadePrefixPattern.IsMatch(name))
                    {
                        try
                        {
                            Parameter dn = vp.get_Parameter((BuiltInParameter)(-1005001));
                            // A missing parameter is treated the same as one holding
                            // InvalidElementId.
                            ElementId dId = dn != null ? dn.AsElementId() : ElementId.InvalidElementId;
                            if (dId == null || dId == ElementId.InvalidElementId)
                            {
                                Level lvl = vp.GenLevel;
                                if (lvl != null)
                                {
                                    int score = ScoreFloorPlanView(vp.ViewType, name);
                                    ViewPlan existingBest = null;
                                    destMainFloorPlanByLevelId.TryGetValue(lvl.Id, out existingBest);
                                    if (existingBest == null)
                                        destMainFloorPlanByLevelId[lvl.Id] = vp;
                                    else
                                    {
                                        // The stored plan's score is recomputed on each comparison
                                        // instead of being cached.
                                        int existingScore = ScoreFloorPlanView(existingBest.ViewType, existingBest.Name);
                                        if (score > existingScore) destMainFloorPlanByLevelId[lvl.Id] = vp;
                                    }
                                }
                            }
                        }
                        catch (Exception ex) { Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(BuildDestViewLookups)}: Skipped dest view '{vp.Name}' during main floor plan scan — {ex.Message}"); }
                    }
                }
            }
#pragma warning restore IL2026
        }

        /// <summary>
        /// Returns true only when a destination view was found, the source view resolved, and
        /// neither skip rule applies. The ref outputs are reset first, so stale caller values never
        /// leak through.
        /// </summary>
        static bool ResolveDestView(RdoConvertContext ctx, string sourceViewUniqueId, int elementCount, Dictionary<string, View> destViewByName, Dictionary<string, View> destViewByNormName, Dictionary<ElementId, ViewPlan> destMainFloorPlanByLevelId, ref View sourceView, ref View destView, ref bool matchedByNormalisedName)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ResolveDestView)}");
            sourceView = ctx.Inputs.Doc.GetElement(sourceViewUniqueId) as View;
            destView = null;
            matchedByNormalisedName = false;

            MatchDestView(ctx, sourceViewUniqueId, sourceView, destViewByName, destViewByNormName, destMainFloorPlanByLevelId, ref destView, ref matchedByNormalisedName);

            if (destView == null)
            {
                ReportNoMatchSkip(ctx, sourceView, sourceViewUniqueId, elementCount);
                return false;
            }

            // Only the UniqueId step can find a destination view without a resolved source view.
            // This case returns false without adding anything to Result.
            if (sourceView == null) return false;

            // The facade-variant check runs first. Both checks count a skip in ViewsSkipped.
            if (ShouldSkipFacadeVariant(ctx, sourceView, matchedByNormalisedName)) return false;
            if (ShouldSkipInteriorElevation(ctx, sourceView)) return false;
            return true;
        }

        /// <summary>
        /// Each step runs only while destView is still null. The order is: same UniqueId in the
        /// destination, exact name, normalised name or RenamedViewMap, then the level redirect for
        /// plans. Facade-prefixed views from a facade source skip the first two steps, so they can
        /// only match through normalisation or the level redirect.
        /// </summary>
        static void MatchDestView(RdoConvertContext ctx, string sourceViewUniqueId, View sourceView, Dictionary<string, View> destViewByName, Dictionary<string, View> destViewByNormName, Dictionary<ElementId, ViewPlan> destMainFloorPlanByLevelId, ref View destView, ref bool matchedByNormalisedName)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(MatchDestView)}");
            bool isFacadePrefixedView = ctx.Inputs.IsFacadeSource && sourceView != null
                                        && FacadePrefixPattern.IsMatch(sourceView.Name);

            // GetElement by UniqueId gives null when no such element exists, and the as-cast gives
            // null for non-views, so the next step takes over.
            if (!isFacadePrefixedView)
                destView = ctx.Inputs.DestDoc.GetElement(sourceViewUniqueId) as View;

            if (destView == null && sourceView != null && !isFacadePrefixedView)
            {
                // TryGetValue writes null into destView on a miss, which keeps the following steps
                // active.
                destViewByName.TryGetValue(sourceView.Name, out destView);
                if (destView != null)
                    Logger.LogInfo($"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] View '{sourceView.Name}' matched by name (UniqueId changed on detach)");
            }

            if (destView == null && sourceView != null)
                MatchDestViewByNormalisedName(ctx, sourceView, isFacadePrefixedView, destViewByNormName, ref destView, ref matchedByNormalisedName);

            if (destView == null && sourceView != null)
                RedirectDoSpecificViewByLevel(ctx, sourceView, sourceViewUniqueId, destMainFloorPlanByLevelId, ref destView);
        }

        /// <summary>
        /// For facade-prefixed views with a RenamedViewMap, the map entry under the normalised key
        /// wins over the name dictionary. A deleted target only logs a warning and falls through.
        /// Both success paths set matchedByNormalisedName, which ShouldSkipFacadeVariant depends
        /// on.
        /// </summary>
        static void MatchDestViewByNormalisedName(RdoConvertContext ctx, View sourceView, bool isFacadePrefixedView, Dictionary<string, View> destViewByNormName, ref View destView, ref bool matchedByNormalisedName)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(MatchDestViewByNormalisedName)}");
            var key = RdoNamingService.NormaliseViewName(sourceView.Name);

            if (isFacadePrefixedView && ctx.Inputs.RenamedViewMap != null)
            {
                ElementId renamedId = null;
                // A key missing from the map goes silently to the dictionary lookup.
                if (ctx.Inputs.RenamedViewMap.TryGetValue(key, out renamedId))
                {
                    View candidate = ctx.Inputs.DestDoc.GetElement(renamedId) as View;
                    if (candidate != null && candidate.IsValidObject)
                    {
                        destView = candidate;
                        matchedByNormalisedName = true;
                        Logger.LogInfo($"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] View '{sourceView.Name}' - RenamedViewMap['{key}'] - id={renamedId.Value} ('{destView.Name}')");
                    }
                    else
                    {
                        Logger.LogWarning($"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] RenamedViewMap['{key}'] id={renamedId.Value} is no longer valid - falling back to name lookup");
                    }
                }
            }

            if (destView == null)
            {
                destViewByNormName.TryGetValue(key, out destView);
                if (destView != null)
                {
                    matchedByNormalisedName = true;
                    Logger.LogInfo($"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] View '{sourceView.Name}' - normalised to '{key}' - matched '{destView.Name}' in master");
                }
            }
        }
        /// <summary>
        /// Applies only to ViewPlans whose UniqueId is listed in DoSpecificViewUniqueIds. It finds
        /// a destination level with the same name, ignoring case, so "Level 2" matches "LEVEL 2",
        /// then uses the plan that BuildDestViewLookups chose for that level. If any step finds
        /// nothing, destView stays null, and exceptions only log a warning.
        /// </summary>
        static void RedirectDoSpecificViewByLevel(RdoConvertContext ctx, View sourceView, string sourceViewUniqueId, Dictionary<ElementId, ViewPlan> destMainFloorPlanByLevelId, ref View destView)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RedirectDoSpecificViewByLevel)}");
            ViewPlan sourcePlan = sourceView as ViewPlan;
            if (sourcePlan == null || !ctx.DetailCollection.DoSpecificViewUniqueIds.Contains(sourceViewUniqueId)) return;
            try
            {
                Level sourceLevel = sourcePlan.GenLevel;
                if (sourceLevel == null) return;
                Level masterLevel = null;
                foreach (Level ml in new FilteredElementCollector(ctx.Inputs.DestDoc).OfClass(typeof(Level)).Cast<Level>())
                {
                    // The first level with a matching name is taken, even if later levels share
                    // it.
                    if (ml != null && string.Equals(ml.Name, sourceLevel.Name, StringComparison.OrdinalIgnoreCase)) { masterLevel = ml; break; }
                }
                if (masterLevel != null)
                {
                    ViewPlan masterPlan = null;
                    destMainFloorPlanByLevelId.TryGetValue(masterLevel.Id, out masterPlan);
                    if (masterPlan != null)
                    {
                        destView = masterPlan;
                        Logger.LogInfo($"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] DO view '{sourceView.Name}' - level '{sourceLevel.Name}' - redirected to '{destView.Name}' in master");
                    }
                }
            }
            catch (Exception ex) { Logger.LogWarning($"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] Level-based redirect failed for '{sourceView.Name}' - {ex.Message}"); }
        }

        static void ReportNoMatchSkip(RdoConvertContext ctx, View sourceView, string sourceViewUniqueId, int elementCount)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ReportNoMatchSkip)}");
            // Falls back to the UniqueId text when the source view could not be resolved, so the
            // report still names something.
            string displayName = sourceView != null ? sourceView.Name : $"UniqueId={sourceViewUniqueId}";
            Logger.LogWarning($"{nameof(RdoConverterService)}: No matching view in master for '{displayName}' - skipping {elementCount} detail elements");
            ctx.Inputs.Result.ViewsSkipped++;
            ctx.Inputs.Result.ViewGroupDetails.Add(new RdoViewGroupDetail { ViewName = displayName, Succeeded = false, Reason = "No matching view in master document" });
        }

        /// <summary>
        /// Skips only when four things hold: the name matches FacadePrefixPattern, the match came
        /// through normalisation, a winning prefix is set, and the name does not start with that
        /// prefix (ignoring case). Views matched by UniqueId or exact name are never skipped here.
        /// </summary>
        static bool ShouldSkipFacadeVariant(RdoConvertContext ctx, View sourceView, bool matchedByNormalisedName)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ShouldSkipFacadeVariant)}");
            if (!FacadePrefixPattern.IsMatch(sourceView.Name) || !matchedByNormalisedName) return false;
            if (string.IsNullOrEmpty(ctx.Inputs.FacadeWinningPrefix)) return false;
            string winningPrefix = ctx.Inputs.FacadeWinningPrefix;
            if (sourceView.Name.StartsWith(winningPrefix, StringComparison.OrdinalIgnoreCase)) return false;

            // The element id is added to the display name so same-named variants stay
            // distinguishable in the report.
            string safeDisplayName = $"{sourceView.Name}  (id={sourceView.Id.Value})";
            Logger.LogInfo($"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] View '{sourceView.Name}' - not {winningPrefix} facade variant, skipping.");
            ctx.Inputs.Result.ViewsSkipped++;
            ctx.Inputs.Result.ViewGroupDetails.Add(new RdoViewGroupDetail { ViewName = safeDisplayName, Succeeded = false, Reason = $"Not {winningPrefix} facade variant - only {winningPrefix} annotations copied to consolidated view for this option" });
            return true;
        }

        /// <summary>
        /// Applies only to elevations and sections coming from a non-facade source whose name
        /// IsOptionCodeElevation rejects. Unlike the other skips, it adds no ViewGroupDetails
        /// entry.
        /// </summary>
        static bool ShouldSkipInteriorElevation(RdoConvertContext ctx, View sourceView)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ShouldSkipInteriorElevation)}");
            if (!(sourceView.ViewType == ViewType.Elevation || sourceView.ViewType == ViewType.Section)) return false;
            if (ctx.Inputs.IsFacadeSource) return false;
            if (IsOptionCodeElevation(sourceView.Name)) return false;

            Logger.LogInfo($"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] Skipping shared facade elev '{sourceView.Name}' - already populated by facade pass");
            ctx.Inputs.Result.ViewsSkipped++;
            return true;
        }

        /// <summary>
        /// Prints crop box corners to one decimal place and the translation to two. Min and Max are
        /// printed as stored, without applying the box's Transform. Any exception becomes a
        /// warning, so this diagnostic never stops the caller.
        /// </summary>
        static void LogFacadeDestViewDiag(View destView, string targetOptionName, XYZ translation)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(LogFacadeDestViewDiag)}");
            try
            {
                var cropBox = destView.CropBox;
                var cropStr = cropBox != null
                    ? $"({cropBox.Min.X:F1},{cropBox.Min.Y:F1},{cropBox.Min.Z:F1})-({cropBox.Max.X:F1},{cropBox.Max.Y:F1},{cropBox.Max.Z:F1})"
                    : "null";
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(LogFacadeDestViewDiag)}: [{targetOptionName}] DIAG destView '{destView.Name}' id={destView.Id.Value} cropBox={cropStr} translation=({translation.X:F2},{translation.Y:F2},{translation.Z:F2})");
            }
            catch (Exception diagEx)
            {
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(LogFacadeDestViewDiag)}: [{targetOptionName}] DIAG failed — {diagEx.Message}");
            }
        }

        /// <summary>
        /// Opens its own transaction, so it must run while no other transaction is open on destDoc.
        /// It returns true only when the parameter -1005001 was actually written. When that
        /// parameter is missing or read-only, the empty transaction still commits and the method
        /// returns false. The return value, not the log line, tells whether anything changed.
        /// </summary>
        static bool ExposeDestViewOption(Document destDoc, View destView, ElementId targetOptId, string targetOptionName)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ExposeDestViewOption)}");
            bool success = false;
            using (Transaction tExpose = new Transaction(destDoc, $"RDO: Expose DO in '{destView.Name}'"))
            {
                tExpose.Start();
                try
                {
                    Parameter dp = destView.get_Parameter((BuiltInParameter)(-1005001));
                    if (dp != null && !dp.IsReadOnly)
                    {
                        dp.Set(targetOptId);
                        destDoc.Regenerate();
                        success = true;
                    }
                    tExpose.Commit();
                    Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ExposeDestViewOption)}: [{targetOptionName}] exposed option in '{destView.Name}'");
                }
                catch (Exception ex)
                {
                    // Rolling back undoes a Set that succeeded before a failing Regenerate, so the
                    // view is left unchanged.
                    tExpose.RollBack();
                    success = false;
                    Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(ExposeDestViewOption)}: [{targetOptionName}] failed for '{destView.Name}' — {ex.Message}");
                }
            }
            return success;
        }

        /// <summary>
        /// Writes InvalidElementId rather than a value saved earlier, so the view ends with no id
        /// in this parameter, whatever it held before ExposeDestViewOption.
        /// </summary>
        static void RestoreDestViewOption(Document destDoc, View destView, string targetOptionName)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RestoreDestViewOption)}");
            using (Transaction tRestore = new Transaction(destDoc, $"RDO: Restore '{destView.Name}' to Main Model"))
            {
                tRestore.Start();
                try
                {
                    Parameter dp = destView.get_Parameter((BuiltInParameter)(-1005001));
                    if (dp != null && !dp.IsReadOnly) dp.Set(ElementId.InvalidElementId);
                    tRestore.Commit();
                    Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(RestoreDestViewOption)}: [{targetOptionName}] restored '{destView.Name}' to Main Model");
                }
                catch (Exception ex)
                {
                    tRestore.RollBack();
                    Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(RestoreDestViewOption)}: [{targetOptionName}] failed for '{destView.Name}' — {ex.Message}");
                }
            }
        }

        /// <summary>
        /// Hands the parameter and its prior id back so RestoreSourceViewOption can put them back.
        /// needsReexpose is only ever cleared here, never set. On a missing or read-only parameter
        /// it is cleared and reexposeOrigId stays InvalidElementId. On an exception it is cleared
        /// while reexposeParam and reexposeOrigId keep their values, so callers should check
        /// needsReexpose before restoring.
        /// </summary>
        static void ReexposeSourceView(Document sourceDoc, View sourceView, ElementId targetOptionId, string targetOptionName, ref bool needsReexpose, ref Parameter reexposeParam, ref ElementId reexposeOrigId)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ReexposeSourceView)}");
            reexposeParam = sourceView.get_Parameter((BuiltInParameter)(-1005001));
            reexposeOrigId = ElementId.InvalidElementId;
            if (reexposeParam != null && !reexposeParam.IsReadOnly)
            {
                // The current id is read before the transaction changes it; it is the value a
                // later restore writes back.
                reexposeOrigId = reexposeParam.AsElementId();
                try
                {
                    // If Set or Regenerate throws, disposing the uncommitted transaction rolls it
                    // back, leaving the source view unchanged.
                    using (Transaction tReexpose = new Transaction(sourceDoc, $"RDO: Re-expose DO in source '{sourceView.Name}'"))
                    {
                        tReexpose.Start();
                        reexposeParam.Set(targetOptionId);
                        sourceDoc.Regenerate();
                        tReexpose.Commit();
                    }
                    Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ReexposeSourceView)}: [{targetOptionName}] exposed option in source '{sourceView.Name}'");
                }
                catch (Exception exReexpose)
                {
                    Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(ReexposeSourceView)}: Could not re-expose DO in source '{sourceView.Name}' — {exReexpose.Message}");
                    needsReexpose = false;
                }
            }
            else
            {
                needsReexpose = false;
            }
        }

        /// <summary>
        /// A null reexposeParam throws inside the try and ends up as a logged warning, not a crash.
        /// </summary>
        static void RestoreSourceViewOption(Document sourceDoc, View sourceView, Parameter reexposeParam, ElementId reexposeOrigId)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RestoreSourceViewOption)}");
            try
            {
                using (Transaction tRestoreSrc = new Transaction(sourceDoc, "RDO: Restore DO visibility after spot copy"))
                {
                    tRestoreSrc.Start();
                    reexposeParam.Set(reexposeOrigId);
                    tRestoreSrc.Commit();
                }
            }
            catch (Exception ex) { Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(RestoreSourceViewOption)}: Could not restore DO visibility for '{sourceView.Name}' — {ex.Message}"); }
        }

        /// <summary>
        /// Reads three integer parameters by id and saves their values, using 0 when a parameter is
        /// missing, then zeroes the nonzero writable ones in one transaction. For example,
        /// originals 1, 0, 1 set only the first and third to 0. When all three are 0 or missing, no
        /// transaction runs and cropWasChanged stays false.
        /// </summary>
        static void DisableSourceCrop(Document sourceDoc, View sourceView, string targetOptionName, ref bool cropWasChanged, ref Parameter cropParam, ref Parameter cropVisParam, ref Parameter annoCropParam, ref int origCrop, ref int origCropVis, ref int origAnnoCrop)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DisableSourceCrop)}");
            cropParam = sourceView.get_Parameter((BuiltInParameter)(-1005090));
            cropVisParam = sourceView.get_Parameter((BuiltInParameter)(-1005091));
            annoCropParam = sourceView.get_Parameter((BuiltInParameter)(-1005094));
            origCrop = cropParam != null ? cropParam.AsInteger() : 0;
            origCropVis = cropVisParam != null ? cropVisParam.AsInteger() : 0;
            origAnnoCrop = annoCropParam != null ? annoCropParam.AsInteger() : 0;
            cropWasChanged = false;
            if (origCrop != 0 || origCropVis != 0 || origAnnoCrop != 0)
            {
                try
                {
                    using (Transaction tCrop = new Transaction(sourceDoc, $"RDO: Disable crop on source '{sourceView.Name}'"))
                    {
                        tCrop.Start();
                        // A read-only parameter is left as is, yet cropWasChanged still turns true
                        // after commit even if nothing was writable.
                        if (cropParam != null && !cropParam.IsReadOnly && origCrop != 0) cropParam.Set(0);
                        if (cropVisParam != null && !cropVisParam.IsReadOnly && origCropVis != 0) cropVisParam.Set(0);
                        if (annoCropParam != null && !annoCropParam.IsReadOnly && origAnnoCrop != 0) annoCropParam.Set(0);
                        sourceDoc.Regenerate();
                        tCrop.Commit();
                        // Set only after Commit succeeds, so a failure inside the try leaves it
                        // false while the saved originals stay available to the caller.
                        cropWasChanged = true;
                        Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(DisableSourceCrop)}: [{targetOptionName}] Disabled crop on source view '{sourceView.Name}'");
                    }
                }
                catch (Exception ex) { Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DisableSourceCrop)}: Could not disable crop on source '{sourceView.Name}' — {ex.Message}"); }
            }
        }
    }
}
