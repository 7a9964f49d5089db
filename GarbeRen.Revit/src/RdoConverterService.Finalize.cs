/*
 * Finishes an RDO conversion in the destination Revit document once elements have been copied and
 * translated. CleanupAndFinalize either groups or deletes the copied Main Model elements, can
 * delete the destination's pre-existing design option elements, removes copied elements that
 * landed outside the translated source bounds, and associates the From reference planes with the
 * scope box. SaveAndDiagnose then stores the scope box option data, counts Solve views when a
 * scope box exists, and fills the result object. Each editing step runs in its own Transaction and
 * catches its own exceptions, rolling back and logging a warning, so a failed step does not stop
 * the later ones. All state is read from and written to the shared RdoConvertContext.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace GarbeRen.Revit;

/// <summary>
/// Core business logic for RDO copy, transform, grouping, and scope box creation.
/// </summary>
public partial class RdoConverterService
{
    #region constants

    /// <summary>
    /// World X position placed at origin into the selected target destination.
    /// </summary>
    private const double RdoOriginX = 300.0;

    /// <summary>
    /// World Y position placed at origin into the selected target destination.
    /// </summary>
    private const double RdoOriginY = -300.0;

    /// <summary>
    /// The gap between copies in world coordinates.
    /// </summary>
    private const double RdoGap = 10.0;

    /// <summary>
    /// Regex pattern matching a facade-prefixed elevation name (F1_, E1_, etc.).
    /// </summary>
    private static readonly Regex FacadePrefixPattern
        = new Regex(@"^[A-Z]\d+[_\-]", RegexOptions.IgnoreCase | RegexOptions.Compiled);

    #endregion


    /// <summary>
    /// Returns at once when no Main Model elements were copied. Otherwise the per-option
    /// IncludeMMForThisOption flag decides whether the copies are kept as a group or deleted.
    /// </summary>
    private static void HandleCopiedMainModelGeometry(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(HandleCopiedMainModelGeometry)}", null);
        if (ctx.Copy.CopiedMMIds.Count == 0) return;

        if (ctx.Inputs.IncludeMMForThisOption)
            GroupMainModelElements(ctx);
        else
            DeleteCopiedMainModelElements(ctx);
    }

    private static void GroupMainModelElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(GroupMainModelElements)}", null);
        // Keeps only ids that still resolve in the destination document, because an id may no
        // longer resolve there. The surviving ids are added to Result.CopiedMMIds before grouping
        // is tried, so they are recorded even if the group transaction later rolls back.
        var copiedMmIds = ctx.Copy.CopiedMMIds.Where(id => ctx.Inputs.DestDoc.GetElement(id) != null).ToList();
        ctx.Inputs.Result.CopiedMMIds.AddRange(copiedMmIds);

        if (copiedMmIds.Count > 0)
        {
            // The group type name is built from the option name. For example, option "A" gives
            // "RDO_MM_A".
            string groupName = $"RDO_MM_{ctx.Inputs.TargetOptionName}";
            using (var tx = new Transaction(ctx.Inputs.DestDoc, $"RDO: Group MM elements for {ctx.Inputs.TargetOptionName}"))
            {
                tx.Start();
                var opts = tx.GetFailureHandlingOptions();
                // The failures preprocessor keeps warnings from interrupting the transaction.
                // SetClearAfterRollback(true) discards pending failures if the catch block rolls
                // back.
                opts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
                opts.SetClearAfterRollback(true);
                tx.SetFailureHandlingOptions(opts);
                try
                {
                    Autodesk.Revit.DB.Group group = ctx.Inputs.DestDoc.Create.NewGroup(copiedMmIds);
                    if (group != null && group.GroupType is GroupType gt)
                    {
                        try
                        {
                            // Renaming throws when the name is already in use. The fallback
                            // appends the group's element id, giving for example
                            // "RDO_MM_A_123456". If that also fails, the group keeps Revit's
                            // default type name.
                            gt.Name = groupName;
                        }
                        catch (Exception ex)
                        {
                            Logger.LogInfo($"RdoConverterService.{nameof(GroupMainModelElements)}: [{ctx.Inputs.TargetOptionName}] Group name '{groupName}' taken - trying suffix - {ex.Message}");
                            try
                            {
                                gt.Name = $"{groupName}_{group.Id.Value}";
                            }
                            catch (Exception inner)
                            {
                                Logger.LogInfo($"RdoConverterService.{nameof(GroupMainModelElements)}: [{ctx.Inputs.TargetOptionName}] Could not rename MM (Main Model) group to '{groupName}_{group.Id.Value}' - group will retain default name - {inner.Message}");
                            }
                        }
                    }
                    // Commits even when both rename attempts failed, so a naming conflict never
                    // costs the group itself.
                    tx.Commit();
                    if (group != null)
                    {
                        // The group id is written to the result only after a successful commit, so
                        // the result never points at a group that was rolled back.
                        ctx.Inputs.Result.CopiedMMGroupId = group.Id;
                        Logger.LogInfo($"RdoConverterService.{nameof(GroupMainModelElements)}: [{ctx.Inputs.TargetOptionName}] created group '{group.GroupType?.Name}' (Id={group.Id.Value}) with {copiedMmIds.Count} members");
                    }
                }
                catch (Exception ex)
                {
                    // Rolling back removes the new group, but the copied elements stay in the
                    // document ungrouped.
                    tx.RollBack();
                    Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(GroupMainModelElements)}: T_GroupCopiedMM failed - {ex.Message}. MM (Main Model) elements remain ungrouped.");
                }
            }
        }
        // Logged on every grouping path, including when no ids survived the filter or grouping
        // failed.
        Logger.LogInfo($"RdoConverterService.{nameof(GroupMainModelElements)}: [{ctx.Inputs.TargetOptionName}] T_DeleteCopiedMM skipped (includeMMForThisOption=True) - {copiedMmIds.Count} MM (Main Model) elements kept and flagged for red highlight");
    }

    /// <summary>
    /// Deletes the copied Main Model elements that still exist. Filtering inside the transaction
    /// keeps ids that no longer resolve out of Delete. The log shows how many of the original
    /// copies were still present.
    /// </summary>
    private static void DeleteCopiedMainModelElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(DeleteCopiedMainModelElements)}", null);
        using (var tx = new Transaction(ctx.Inputs.DestDoc, "RDO: Delete copied Main Model geometry"))
        {
            tx.Start();
            var opts = tx.GetFailureHandlingOptions();
            opts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            opts.SetClearAfterRollback(true);
            tx.SetFailureHandlingOptions(opts);
            try
            {
                var toDelete = ctx.Copy.CopiedMMIds.Where(id => ctx.Inputs.DestDoc.GetElement(id) != null).ToList();
                Logger.LogInfo($"RdoConverterService.{nameof(DeleteCopiedMainModelElements)}: [{ctx.Inputs.TargetOptionName}] T_DeleteCopiedMM: {toDelete.Count} of {ctx.Copy.CopiedMMIds.Count} copied MM (Main Model) elements to delete");
                // Delete is skipped for an empty list, so the transaction commits with no changes.
                if (toDelete.Count > 0)
                    ctx.Inputs.DestDoc.Delete(toDelete);
                tx.Commit();
                Logger.LogInfo($"RdoConverterService.{nameof(DeleteCopiedMainModelElements)}: [{ctx.Inputs.TargetOptionName}] T_DeleteCopiedMM committed");
            }
            catch (Exception ex)
            {
                tx.RollBack();
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DeleteCopiedMainModelElements)}: T_DeleteCopiedMM failed - {ex.Message}");
            }
        }
    }

    /// <summary>
    /// Deletes the elements that were collected from the target design option before copying,
    /// sparing any id that is also among the copies. For example, pre-collected {1,2,3} with copied
    /// {3,4} deletes only 1 and 2. When nothing was pre-collected, the step logs a warning and
    /// opens no transaction.
    /// </summary>
    private static void DeleteOriginalDesignOptionElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(DeleteOriginalDesignOptionElements)}", null);
        if (ctx.Transform.PreCollectedDestDoIds.Count == 0)
        {
            Logger.LogWarning($"RdoConverterService.{nameof(DeleteOriginalDesignOptionElements)}: skipped - no pre-collected destDoc elements (targetOption may not have existed in destDoc)");
            return;
        }
        using (var tx = new Transaction(ctx.Inputs.DestDoc, "RDO: Delete original Design Option elements"))
        {
            tx.Start();
            var opts = tx.GetFailureHandlingOptions();
            opts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            opts.SetClearAfterRollback(true);
            tx.SetFailureHandlingOptions(opts);
            try
            {
                // A HashSet keeps each membership test constant-time while filtering the
                // pre-collected list.
                var copiedSet = new HashSet<ElementId>(ctx.Copy.CopiedModelIds);
                var toDelete = ctx.Transform.PreCollectedDestDoIds.Where(id => !copiedSet.Contains(id)).ToList();
                Logger.LogInfo($"RdoConverterService.{nameof(DeleteOriginalDesignOptionElements)}: [{ctx.Inputs.TargetOptionName}] {toDelete.Count} elements to delete (excluded {copiedSet.Count} copied IDs)");
                if (toDelete.Count > 0)
                    ctx.Inputs.DestDoc.Delete(toDelete);
                tx.Commit();
                Logger.LogInfo($"RdoConverterService.{nameof(DeleteOriginalDesignOptionElements)}: [{ctx.Inputs.TargetOptionName}] committed");
            }
            catch (Exception ex)
            {
                tx.RollBack();
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DeleteOriginalDesignOptionElements)}: failed - {ex.Message}");
            }
        }
    }

    /// <summary>
    /// Removes copied model elements whose bounding-box centre falls outside the source bounds
    /// shifted by the conversion translation. A margin of 50 internal units is allowed on each
    /// side. Only X and Y are tested, so height never causes a deletion.
    /// </summary>
    private static void DeleteFloatingCopiedElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(DeleteFloatingCopiedElements)}", null);
        if (ctx.Copy.CopiedModelIds.Count == 0) return;
        using (var tx = new Transaction(ctx.Inputs.DestDoc, "RDO: Delete floating copied elements"))
        {
            tx.Start();
            var opts = tx.GetFailureHandlingOptions();
            opts.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            opts.SetClearAfterRollback(true);
            tx.SetFailureHandlingOptions(opts);
            try
            {
                var sourceBb = ctx.ModelCollection.SourceBb;
                var translation = ctx.Transform.Translation;
                // BB-containment check deletes elements whose center is outside translated source bounds.
                double destMinX = sourceBb.Min.X + translation.X - 50;
                // Example: source X from 0 to 100 with translation X = 300 keeps centres with X in
                // [250, 450]. The Y range is built the same way.
                double destMaxX = sourceBb.Max.X + translation.X + 50;
                double destMinY = sourceBb.Min.Y + translation.Y - 50;
                double destMaxY = sourceBb.Max.Y + translation.Y + 50;
                var floating = new List<ElementId>();
                foreach (var id in ctx.Copy.CopiedModelIds)
                {
                    var elem = ctx.Inputs.DestDoc.GetElement(id);
                    // Elements already deleted by earlier cleanup steps fail this check and are
                    // skipped.
                    if (elem == null || !elem.IsValidObject) continue;
                    // Reference planes, uncategorized elements, annotation-category elements and
                    // elements without a model bounding box are never deleted by this test.
                    if (elem is ReferencePlane) continue;
                    if (elem.Category == null) continue;
                    if (elem.Category.CategoryType == CategoryType.Annotation) continue;
                    // Passing null requests the model bounding box rather than one for a specific
                    // view.
                    var elemBb = elem.get_BoundingBox(null);
                    if (elemBb == null) continue;
                    double elemCenterX = (elemBb.Min.X + elemBb.Max.X) / 2.0;
                    double elemCenterY = (elemBb.Min.Y + elemBb.Max.Y) / 2.0;
                    bool outsideXY = elemCenterX < destMinX || elemCenterX > destMaxX
                                  || elemCenterY < destMinY || elemCenterY > destMaxY;
                    if (outsideXY) floating.Add(id);
                }
                if (floating.Count > 0)
                    ctx.Inputs.DestDoc.Delete(floating);
                tx.Commit();
                Logger.LogInfo($"RdoConverterService.{nameof(DeleteFloatingCopiedElements)}: [{ctx.Inputs.TargetOptionName}] {floating.Count} of {ctx.Copy.CopiedModelIds.Count} copied elements outside translated source bounds deleted");
            }
            catch (Exception ex)
            {
                tx.RollBack();
                Logger.LogWarning($"RdoConverterService.{nameof(DeleteFloatingCopiedElements)}: failed - {ex.Message}");
            }
        }
    }

    /// <summary>
    /// Needs a scope box and at least one From plane, and otherwise returns without a transaction.
    /// Unlike the deletion steps, no failures preprocessor is set. If either association throws,
    /// both are rolled back together.
    /// </summary>
    private static void AssociatePlanesToScopeBox(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(AssociatePlanesToScopeBox)}", null);
        if (ctx.ScopeBox.ScopeBoxElem == null) return;
        if (ctx.ScopeBox.FromPlane1 == null && ctx.ScopeBox.FromPlane2 == null) return;
        using (var tx = new Transaction(ctx.Inputs.DestDoc, "RDO: Associate planes to scope box"))
        {
            tx.Start();
            try
            {
                if (ctx.ScopeBox.FromPlane1 != null)
                    RdoScopeBoxManager.AssociatePlaneToScopeBox(ctx.ScopeBox.FromPlane1, ctx.ScopeBox.ScopeBoxElem.Id);
                if (ctx.ScopeBox.FromPlane2 != null)
                    RdoScopeBoxManager.AssociatePlaneToScopeBox(ctx.ScopeBox.FromPlane2, ctx.ScopeBox.ScopeBoxElem.Id);
                tx.Commit();
                Logger.LogInfo($"RdoConverterService.{nameof(AssociatePlanesToScopeBox)}: [{ctx.Inputs.TargetOptionName}] associated From planes to scope box");
            }
            catch (Exception ex)
            {
                tx.RollBack();
                Logger.LogWarning($"RdoConverterService.{nameof(AssociatePlanesToScopeBox)}: failed - {ex.Message}");
            }
        }
    }

    /// <summary>
    /// Runs the cleanup steps in a fixed order: Main Model handling, optional deletion of
    /// originals, floating-element removal, then plane association. Floating removal comes after
    /// the earlier deletions and skips any copied ids they already removed. When DeleteOriginals is
    /// false, the original design option elements are kept and only logged.
    /// </summary>
    private static void CleanupAndFinalize(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(CleanupAndFinalize)}", null);
        ctx.Inputs.StepCallback?.Invoke("Removing copied Main Model geometry…", 5);
        HandleCopiedMainModelGeometry(ctx);
        if (ctx.Inputs.DeleteOriginals)
        {
            ctx.Inputs.StepCallback?.Invoke("Removing original Design Option elements…", 5);
            DeleteOriginalDesignOptionElements(ctx);
        }
        else
        {
            Logger.LogInfo($"RdoConverterService.{nameof(CleanupAndFinalize)}: [{ctx.Inputs.TargetOptionName}] DeleteOriginals=False - keeping original Design Options");
        }
        DeleteFloatingCopiedElements(ctx);
        AssociatePlanesToScopeBox(ctx);
    }

    /// <summary>
    /// Builds a ScopeBoxOpt for the new scope box with a single condition. The condition's rule
    /// code is generated from the option's safe name and it carries the From and To plane pairs.
    /// Returns without saving when no scope box exists.
    /// </summary>
    private static void SaveScopeBoxOptionData(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(SaveScopeBoxOptionData)}", null);
        if (ctx.ScopeBox.ScopeBoxElem == null) return;
        var sbOption = new ScopeBoxOpt();
        sbOption.ScopeBox = ctx.ScopeBox.ScopeBoxElem;
        var cond = new ScopeBoxOptCond(sbOption, "");
        cond.Rule = RdoNamingService.GenerateCode(ctx.Inputs.SafeName);
        cond.FromPlane1 = ctx.ScopeBox.FromPlane1;
        cond.FromPlane2 = ctx.ScopeBox.FromPlane2;
        cond.ToPlane1 = ctx.ScopeBox.DestToPlane1;
        cond.ToPlane2 = ctx.ScopeBox.DestToPlane2;
        if (ctx.ScopeBox.FromPlane1 != null && ctx.ScopeBox.FromPlane2 != null)
        {
            // xyzFrom is the intersection of the lines taken from the two From planes.
            // FromPlanesSet is true only when that intersection is not null. The To pair below is
            // handled the same way.
            cond.xyzFrom = ProjectTools.GetIntersect(
                ProjectTools.GetLineFromRefPlane(ctx.ScopeBox.FromPlane1),
                ProjectTools.GetLineFromRefPlane(ctx.ScopeBox.FromPlane2));
            cond.FromPlanesSet = cond.xyzFrom != null;
        }
        if (ctx.ScopeBox.DestToPlane1 != null && ctx.ScopeBox.DestToPlane2 != null)
        {
            cond.xyzTo = ProjectTools.GetIntersect(
                ProjectTools.GetLineFromRefPlane(ctx.ScopeBox.DestToPlane1),
                ProjectTools.GetLineFromRefPlane(ctx.ScopeBox.DestToPlane2));
            cond.ToPlanesSet = cond.xyzTo != null;
        }
        // Logs each plane's element id, or "null", so a missing plane can be traced when the saved
        // condition lacks a point.
        Logger.LogInfo($"RdoConverterService.{nameof(SaveScopeBoxOptionData)}: [{ctx.Inputs.TargetOptionName}] Plane diagnostic - "
            + $"FromPlane1={(ctx.ScopeBox.FromPlane1 != null ? ctx.ScopeBox.FromPlane1.Id.Value.ToString() : "null")} "
            + $"FromPlane2={(ctx.ScopeBox.FromPlane2 != null ? ctx.ScopeBox.FromPlane2.Id.Value.ToString() : "null")} "
            + $"ToPlane1={(ctx.ScopeBox.DestToPlane1 != null ? ctx.ScopeBox.DestToPlane1.Id.Value.ToString() : "null")} "
            + $"ToPlane2={(ctx.ScopeBox.DestToPlane2 != null ? ctx.ScopeBox.DestToPlane2.Id.Value.ToString() : "null")}");
        Logger.LogInfo($"RdoConverterService.{nameof(SaveScopeBoxOptionData)}: [{ctx.Inputs.TargetOptionName}] xyzFrom=" +
            $"{(cond.xyzFrom != null ? $"({cond.xyzFrom.X:F2},{cond.xyzFrom.Y:F2})" : "null")} " +
            $"xyzTo={(cond.xyzTo != null ? $"({cond.xyzTo.X:F2},{cond.xyzTo.Y:F2})" : "null")} " +
            $"FromPlanesSet={cond.FromPlanesSet} ToPlanesSet={cond.ToPlanesSet}");
        // Clearing first guarantees the saved option carries exactly this one condition.
        sbOption.Conditions.Clear();
        sbOption.Conditions.Add(cond);
        // SaveScopeBoxOption reports failure by writing into this string rather than throwing.
        string error = string.Empty;
        OptionTools.SaveScopeBoxOption(ctx.Inputs.DestDoc, sbOption, ref error);
        if (!string.IsNullOrEmpty(error))
        {
            // A save error is stored as FatalError, but the scope box and elements created earlier
            // are left in place.
            ctx.Inputs.Result.FatalError = $"Elements and scope box created, but could not save GarbeRen option data: {error}";
            Logger.LogWarning($"RdoConverterService.{nameof(SaveScopeBoxOptionData)}: {ctx.Inputs.Result.FatalError}");
        }
    }

    /// <summary>
    /// Counts non-template plan views in the destination document that carry a valid SolveView
    /// schema entity, and warns when the count is zero. A view whose entity lookup throws is logged
    /// at debug level and not counted. The outer catch keeps a collector failure from escaping,
    /// since this step only produces logs.
    /// </summary>
    private static void RunSolveReadinessDiagnostics(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(RunSolveReadinessDiagnostics)}", null);
        try
        {
            int diagSolveCount = 0;
            foreach (ViewPlan vp in new FilteredElementCollector(ctx.Inputs.DestDoc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>())
            {
                if (vp == null || !vp.IsValidObject || vp.IsTemplate) continue;
                try
                {
                    IElementDao vpDao = ElementDaoFactory.Create(vp);
                    if (vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)vpDao)).IsValid()) diagSolveCount++;
                }
                catch (Exception ex)
                {
                    Logger.LogDebug($"RdoConverterService.{nameof(RunSolveReadinessDiagnostics)}: View '{vp.Name}' lacks SolveView schema entity - {ex.Message}", null);
                }
            }
            Logger.LogInfo($"RdoConverterService.{nameof(RunSolveReadinessDiagnostics)}: [{ctx.Inputs.TargetOptionName}] DIAG-C SolveViews={diagSolveCount} in destDoc");
            if (diagSolveCount == 0)
                Logger.LogWarning($"RdoConverterService.{nameof(RunSolveReadinessDiagnostics)}: [{ctx.Inputs.TargetOptionName}] DIAG-C WARNING - no Solve Views in destDoc. Solve cannot collect elements.");
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"RdoConverterService.{nameof(RunSolveReadinessDiagnostics)}: [{ctx.Inputs.TargetOptionName}] Solve-readiness diagnostics failed - {ex.Message}");
        }
    }

    /// <summary>
    /// Copies the final figures into the result. ModelElementCount is the number of design option
    /// ids collected, not the number actually copied. DetailElementCount sums the per-view detail
    /// lists, for example lists of 3 and 4 give 7.
    /// </summary>
    private static void PopulateConversionResult(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(PopulateConversionResult)}", null);
        Logger.LogInfo($"RdoConverterService.{nameof(PopulateConversionResult)}: Converted '{ctx.Inputs.TargetOptionName}' - "
            + $"{ctx.Inputs.Result.ModelElementsCopied} model elements actually copied "
            + $"({ctx.ModelCollection.DesignOptionElemIds.Count} DO (Design Option) + {ctx.ModelCollection.MainModelElemIds.Count} MM (Main Model) attempted). "
            + $"Views={ctx.Inputs.Result.ViewsGrouped}/{ctx.Inputs.Result.ViewsAttempted}. "
            + $"ScopeBox={ctx.ScopeBox.ScopeBoxElem != null}");
        ctx.Inputs.Result.ScopeBox = ctx.ScopeBox.ScopeBoxElem;
        ctx.Inputs.Result.ScopeBoxCreated = ctx.ScopeBox.ScopeBoxElem != null;
        ctx.Inputs.Result.ModelElementCount = ctx.ModelCollection.DesignOptionElemIds.Count;
        ctx.Inputs.Result.DetailElementCount = ctx.DetailCollection.PerViewDetailIds.Values.Sum(v => v.Count);
    }

    /// <summary>
    /// Saves the option data first, then runs the Solve-view diagnostics only when a scope box
    /// exists. The result is populated last, after any FatalError from the save has been set.
    /// </summary>
    private static void SaveAndDiagnose(RdoConvertContext ctx)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(SaveAndDiagnose)}", null);
        ctx.Inputs.StepCallback?.Invoke("Saving GarbeRen option data…", 7);
        SaveScopeBoxOptionData(ctx);
        if (ctx.ScopeBox.ScopeBoxElem != null)
            RunSolveReadinessDiagnostics(ctx);
        PopulateConversionResult(ctx);
    }

    #region existing helpers

    /// <summary>
    /// Ranks a view for use as the floor plan, with a higher score for a closer match. A FloorPlan
    /// view named "Level Floor Plan" scores 6, "Floor Plan 1" scores 5 (digit but no underscore),
    /// and "Floor_Plan_1" scores 4. Any other FloorPlan view scores 3. A non-floor-plan view scores
    /// 2 unless its name starts with "DND_" or contains "ceiling", which gives 1.
    /// </summary>
    private static int ScoreFloorPlanView(ViewType viewType, string viewName)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(ScoreFloorPlanView)}", null);
        bool isFloorPlan = viewType == ViewType.FloorPlan;
        bool isNamedFloorPlan = viewName.IndexOf("floor plan", StringComparison.OrdinalIgnoreCase) >= 0;
        bool isSkip = viewName.StartsWith("DND_", StringComparison.OrdinalIgnoreCase);
        bool isCeiling = viewName.IndexOf("ceiling", StringComparison.OrdinalIgnoreCase) >= 0;
        bool hasUnderscore = viewName.Contains("_");
        bool hasNumber = viewName.Any(c => char.IsDigit(c));
        if (isFloorPlan && isNamedFloorPlan && !hasUnderscore && !hasNumber) return 6;
        if (isFloorPlan && isNamedFloorPlan && !hasUnderscore) return 5;
        if (isFloorPlan && isNamedFloorPlan) return 4;
        if (isFloorPlan) return 3;
        if (!isSkip && !isCeiling) return 2;
        return 1;
    }

    /// <summary>
    /// Names with a facade prefix, such as "F1_North", are rejected first. Otherwise the name must
    /// start with a run of at least six uppercase letters, digits or underscores that contains a
    /// digit and is followed by whitespace. "ABC123 North" passes, while "ABCDEF North" (no digit)
    /// and "abc123 North" fail. The second pattern has no IgnoreCase option, which is why the
    /// lowercase name fails.
    /// </summary>
    private static bool IsOptionCodeElevation(string viewName)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(IsOptionCodeElevation)}", null);
        if (string.IsNullOrEmpty(viewName)) return false;
        if (FacadePrefixPattern.IsMatch(viewName)) return false;
        var match = Regex.Match(viewName, @"^([A-Z0-9_]{6,})\s+");
        return match.Success && match.Groups[1].Value.Any(c => char.IsDigit(c));
    }

    /// <summary>
    /// Keeps only the parts of the world translation that lie along the view's right and up
    /// directions and drops the part along the view direction. This is an exact projection when the
    /// two directions are unit length and perpendicular. Example: right (1,0,0), up (0,0,1) and
    /// translation (300,-300,0) give (300,0,0).
    /// </summary>
    private static XYZ ComputeElevationInPlaneTranslation(XYZ rightDirection, XYZ upDirection, XYZ worldTranslation)
    {
        Logger.LogDebug($"RdoConverterService.{nameof(ComputeElevationInPlaneTranslation)}", null);
        double rightComponent = worldTranslation.DotProduct(rightDirection);
        double upComponent = worldTranslation.DotProduct(upDirection);
        return rightDirection.Multiply(rightComponent).Add(upDirection.Multiply(upComponent));
    }

    #endregion
}
