/*
 * Runs the clean-up and save stages of a Design Option conversion. Every method is static and
 * reads and writes one shared RdoConvertContext. CleanupAndFinalize either groups or deletes the
 * copied Main Model elements, then optionally deletes the original option elements, prunes copies
 * that fall outside the translated source bounds, and ties the From planes to the scope box.
 * SaveAndDiagnose then stores the scope-box option data, counts Solve views and fills in the
 * result. Each document change runs in its own transaction that is rolled back and logged on
 * failure, so a failed step does not stop the steps after it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using GarbeRen.Common;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.Dao;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.ViewModel;
using Microsoft.VisualBasic.CompilerServices;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

public partial class RdoConverterService
{
    private const double RdoOriginX = 300.0;
    private const double RdoOriginY = -300.0;
    private const double RdoGap = 10.0;

    // Regex: facade/option prefix like "A1_", "B2-", "C1_" (Letter + Digit(s) + _ or -)
    // Used in IsOptionCodeElevation to NOT treat facade-baked elevations like "A1_SE1" as option-coded.
    private static readonly Regex FacadePrefixPattern = new Regex(
        @"^[A-Z]\d+[_\-]",
        RegexOptions.IgnoreCase | RegexOptions.Compiled);

    /// <summary>
    /// Holds no state; callers work only through the context object passed to each static method.
    /// </summary>
    public RdoConverterService()
    {
    }

    private static void HandleCopiedMainModelGeometry(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(HandleCopiedMainModelGeometry)}");
        // With no Main Model copies there is nothing to group or delete, so both branches are
        // skipped.
        if (ctx.Copy.CopiedMMIds.Count == 0) return;
        // The per-option flag decides whether Main Model copies stay in the result as a group or
        // are removed entirely.
        if (ctx.Inputs.IncludeMMForThisOption) GroupMainModelElements(ctx); else DeleteCopiedMainModelElements(ctx);
    }

    private static void GroupMainModelElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(GroupMainModelElements)}");
        // Revit has limits on Group membership; passing invalid elements to NewGroup
        // rolls back the ENTIRE group. Filter the copied MM (Main Model) elements first.
        List<ElementId> members = ctx.Copy.CopiedMMIds
            .Where(id => RevitDataService.IsGroupable(ctx.Inputs.DestDoc, id))
            .ToList();
        // The filtered ids go into the result before the group is built, so they are still
        // reported if grouping later rolls back.
        ctx.Inputs.Result.CopiedMMIds.AddRange(members);
        if (members.Count > 0)
        {
            string groupName = $"RDO_MM_{ctx.Inputs.TargetOptionName}";
            using Transaction txGroup = new Transaction(ctx.Inputs.DestDoc, $"RDO: Group MM elements for {ctx.Inputs.TargetOptionName}");
            txGroup.Start();
            // The failure options are configured before any change is made: the preprocessor
            // suppresses warnings, and clear-after-rollback discards pending failures if the
            // transaction is rolled back instead of reporting them.
            FailureHandlingOptions txFholderGroup = txGroup.GetFailureHandlingOptions();
            txFholderGroup.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            txFholderGroup.SetClearAfterRollback(true);
            txGroup.SetFailureHandlingOptions(txFholderGroup);
            try
            {
                Autodesk.Revit.DB.Group grp = ctx.Inputs.DestDoc.Create.NewGroup(members);
                if (grp != null)
                {
                    GroupType grpType = grp.GroupType;
                    if (grpType != null)
                    {
                        // Any exception from the rename triggers one retry with the group's
                        // element id appended, e.g. "RDO_MM_Option 1" becomes "RDO_MM_Option
                        // 1_4711"; if that also throws, Revit's default group name is kept and the
                        // transaction still commits.
                        try
                        {
                            grpType.Name = groupName;
                        }
                        catch (Exception ex22)
                        {
                            // The exception is recorded in the Visual Basic runtime error state
                            // and cleared once it has been logged; every catch block here follows
                            // the same pattern.
                            ProjectData.SetProjectError(ex22);
                            Exception ex = ex22;
                            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(GroupMainModelElements)}: [{ctx.Inputs.TargetOptionName}] Group name '{groupName}' taken - trying suffix - {ex.Message}");
                            try
                            {
                                grpType.Name = $"{groupName}_{grp.Id.Value}";
                            }
                            catch (Exception ex23)
                            {
                                ProjectData.SetProjectError(ex23);
                                Exception ex2 = ex23;
                                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(GroupMainModelElements)}: [{ctx.Inputs.TargetOptionName}] Could not rename MM (Main Model) group to '{groupName}_{grp.Id.Value}' - group will retain default name - {ex2.Message}");
                                ProjectData.ClearProjectError();
                            }

                            ProjectData.ClearProjectError();
                        }
                    }
                }

                // The group id is stored only after Commit returns, so a group lost to rollback is
                // never recorded.
                txGroup.Commit();
                if (grp != null)
                {
                    ctx.Inputs.Result.CopiedMMGroupId = grp.Id;
                    Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(GroupMainModelElements)}: [{ctx.Inputs.TargetOptionName}] created group '{grp.GroupType?.Name}' (Id={grp.Id.Value}) with {members.Count} members");
                }
            }
            catch (Exception ex24)
            {
                ProjectData.SetProjectError(ex24);
                Exception ex3 = ex24;
                // Rollback undoes both the group creation and any rename. The member ids added to
                // the result earlier remain there.
                txGroup.RollBack();
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(GroupMainModelElements)}: T_GroupCopiedMM failed - {ex3.Message}. MM (Main Model) elements remain ungrouped.");
                ProjectData.ClearProjectError();
            }
        }

        // This line is logged whether or not a group was created, including when no member passed
        // the filter.
        Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(GroupMainModelElements)}: [{ctx.Inputs.TargetOptionName}] T_DeleteCopiedMM skipped (includeMMForThisOption=True) - {members.Count} MM (Main Model) elements kept and flagged for red highlight");
    }

    private static void DeleteCopiedMainModelElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DeleteCopiedMainModelElements)}");
        using Transaction txDeleteMM = new Transaction(ctx.Inputs.DestDoc, "RDO: Delete copied Main Model geometry");
        txDeleteMM.Start();
        FailureHandlingOptions txFholderDeleteMM = txDeleteMM.GetFailureHandlingOptions();
        txFholderDeleteMM.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
        txFholderDeleteMM.SetClearAfterRollback(true);
        txDeleteMM.SetFailureHandlingOptions(txFholderDeleteMM);
        try
        {
            // Guard: only delete IDs still live in destDoc (clone may have removed some)
            var deleteIds = ctx.Copy.CopiedMMIds
                .Where(id => ctx.Inputs.DestDoc.GetElement(id) != null)
                .ToList();
            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(DeleteCopiedMainModelElements)}: [{ctx.Inputs.TargetOptionName}] T_DeleteCopiedMM: {deleteIds.Count} of {ctx.Copy.CopiedMMIds.Count} copied MM (Main Model) elements to delete");
            if (deleteIds.Count > 0)
                ctx.Inputs.DestDoc.Delete(deleteIds);
            txDeleteMM.Commit();
            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(DeleteCopiedMainModelElements)}: [{ctx.Inputs.TargetOptionName}] T_DeleteCopiedMM committed");
        }
        catch (Exception ex11)
        {
            ProjectData.SetProjectError(ex11);
            Exception ex = ex11;
            txDeleteMM.RollBack();
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DeleteCopiedMainModelElements)}: T_DeleteCopiedMM failed - {ex.Message}");
            ProjectData.ClearProjectError();
        }
    }

    private static void DeleteOriginalDesignOptionElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DeleteOriginalDesignOptionElements)}");
        // An empty pre-collected list means the target option had nothing to remove, so no
        // transaction is opened.
        if (ctx.Transform.PreCollectedDestDoIds.Count == 0)
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DeleteOriginalDesignOptionElements)}: skipped - no pre-collected destDoc elements (targetOption may not have existed in destDoc)");
        else
        {
            using Transaction txDeleteDO = new Transaction(ctx.Inputs.DestDoc, "RDO: Delete original Design Option elements");
            txDeleteDO.Start();
            FailureHandlingOptions txFholderDeleteDO = txDeleteDO.GetFailureHandlingOptions();
            txFholderDeleteDO.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
            txFholderDeleteDO.SetClearAfterRollback(true);
            txDeleteDO.SetFailureHandlingOptions(txFholderDeleteDO);
            try
            {
                // Pre-collected ids that are also among the copied model ids are kept, so this
                // step never deletes the conversion's own copies; the set gives constant-time
                // lookups during the filter.
                HashSet<ElementId> copiedSet = new HashSet<ElementId>(ctx.Copy.CopiedModelIds);
                List<ElementId> toDelete = ctx.Transform.PreCollectedDestDoIds
                    .Where(id => !copiedSet.Contains(id))
                    .ToList();
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(DeleteOriginalDesignOptionElements)}: [{ctx.Inputs.TargetOptionName}] {toDelete.Count} elements to delete (excluded {copiedSet.Count} copied IDs)");
                if (toDelete.Count > 0)
                    ctx.Inputs.DestDoc.Delete(toDelete);
                txDeleteDO.Commit();
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(DeleteOriginalDesignOptionElements)}: [{ctx.Inputs.TargetOptionName}] committed");
            }
            catch (Exception ex12)
            {
                ProjectData.SetProjectError(ex12);
                Exception ex = ex12;
                txDeleteDO.RollBack();
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DeleteOriginalDesignOptionElements)}: failed - {ex.Message}");
                ProjectData.ClearProjectError();
            }
        }
    }

    private static void DeleteFloatingCopiedElements(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DeleteFloatingCopiedElements)}");
        // Without copied model elements there is nothing to test, so the method returns before
        // opening a transaction.
        if (ctx.Copy.CopiedModelIds.Count == 0) return;
        using Transaction txDeleteFloat = new Transaction(ctx.Inputs.DestDoc, "RDO: Delete floating copied elements");
        txDeleteFloat.Start();
        FailureHandlingOptions txFholderDeleteFloat = txDeleteFloat.GetFailureHandlingOptions();
        txFholderDeleteFloat.SetFailuresPreprocessor(new RdoSuppressWarningsPreprocessor());
        txFholderDeleteFloat.SetClearAfterRollback(true);
        txDeleteFloat.SetFailureHandlingOptions(txFholderDeleteFloat);
        try
        {
            BoundingBoxXYZ srcBb = ctx.ModelCollection.SourceBb;
            XYZ trans = ctx.Transform.Translation;
            // The source bounding box is shifted by the translation and grown by 50 on each side
            // in X and Y only; Z is ignored. Example: source X from 0 to 100 with translation X
            // 200 gives a window from 150 to 350.
            double xMin = srcBb.Min.X + trans.X - 50.0;
            double xMax = srcBb.Max.X + trans.X + 50.0;
            double yMin = srcBb.Min.Y + trans.Y - 50.0;
            double yMax = srcBb.Max.Y + trans.Y + 50.0;
            List<ElementId> floatingIds = new List<ElementId>();
            foreach (ElementId cId in ctx.Copy.CopiedModelIds)
            {
                Element el = ctx.Inputs.DestDoc.GetElement(cId);
                // Deleted or invalid elements, reference planes, uncategorised elements,
                // annotation and elements without a model bounding box are never removed by this
                // test.
                if (el == null || !el.IsValidObject) continue;
                if (el is ReferencePlane) continue;
                if (el.Category == null) continue;
                if (el.Category.CategoryType == CategoryType.Annotation) continue;
                BoundingBoxXYZ bb = el.get_BoundingBox(null);
                if (bb == null) continue;
                // Only the centre of the element's box is tested, so an element that overhangs the
                // window but has its centre inside stays. Continuing the example, a centre X of
                // 400 lies outside 150 to 350 and is deleted.
                double ctrX = (bb.Min.X + bb.Max.X) / 2.0;
                double ctrY = (bb.Min.Y + bb.Max.Y) / 2.0;
                bool inBounds = ctrX >= xMin && ctrX <= xMax && ctrY >= yMin && ctrY <= yMax;
                if (!inBounds)
                    floatingIds.Add(cId);
            }

            // All out-of-bounds ids are deleted in one call. A failure rolls back the whole batch,
            // so either all of them are removed or none are.
            if (floatingIds.Count > 0)
                ctx.Inputs.DestDoc.Delete(floatingIds);
            txDeleteFloat.Commit();
            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(DeleteFloatingCopiedElements)}: [{ctx.Inputs.TargetOptionName}] {floatingIds.Count} of {ctx.Copy.CopiedModelIds.Count} copied elements outside translated source bounds deleted");
        }
        catch (Exception ex13)
        {
            ProjectData.SetProjectError(ex13);
            Exception ex = ex13;
            txDeleteFloat.RollBack();
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(DeleteFloatingCopiedElements)}: failed - {ex.Message}");
            ProjectData.ClearProjectError();
        }
    }

    private static void AssociatePlanesToScopeBox(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(AssociatePlanesToScopeBox)}");
        // Association needs both a scope box and at least one From plane; a plane that is missing
        // is skipped on its own.
        if (ctx.ScopeBox.ScopeBoxElem == null) return;
        if (ctx.ScopeBox.FromPlane1 == null && ctx.ScopeBox.FromPlane2 == null) return;
        using Transaction txPlaneAssoc = new Transaction(ctx.Inputs.DestDoc, "RDO: Associate planes to scope box");
        txPlaneAssoc.Start();
        try
        {
            if (ctx.ScopeBox.FromPlane1 != null)
                RdoScopeBoxManager.AssociatePlaneToScopeBox(ctx.ScopeBox.FromPlane1, ctx.ScopeBox.ScopeBoxElem.Id);
            if (ctx.ScopeBox.FromPlane2 != null)
                RdoScopeBoxManager.AssociatePlaneToScopeBox(ctx.ScopeBox.FromPlane2, ctx.ScopeBox.ScopeBoxElem.Id);

            txPlaneAssoc.Commit();
            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(AssociatePlanesToScopeBox)}: [{ctx.Inputs.TargetOptionName}] associated From planes to scope box");
        }
        catch (Exception ex14)
        {
            ProjectData.SetProjectError(ex14);
            Exception ex = ex14;
            txPlaneAssoc.RollBack();
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(AssociatePlanesToScopeBox)}: failed - {ex.Message}");
            ProjectData.ClearProjectError();
        }
    }

    private static void CleanupAndFinalize(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(CleanupAndFinalize)}");
        // Steps run in a fixed order: Main Model copies first, then the originals, then the
        // floating-copy pruning, and finally the plane association. Each step has its own
        // transaction, so one step failing does not cancel the next.
        ctx.Inputs.StepCallback?.Invoke("Removing copied Main Model geometry…", 5);
        HandleCopiedMainModelGeometry(ctx);
        if (ctx.Inputs.DeleteOriginals)
        {
            ctx.Inputs.StepCallback?.Invoke("Removing original Design Option elements…", 5);
            DeleteOriginalDesignOptionElements(ctx);
        }
        else
            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(CleanupAndFinalize)}: [{ctx.Inputs.TargetOptionName}] DeleteOriginals=False - keeping original Design Options");
        DeleteFloatingCopiedElements(ctx);
        AssociatePlanesToScopeBox(ctx);
    }

    private static void SaveScopeBoxOptionData(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(SaveScopeBoxOptionData)}");
        // Without a scope box no option data is written and the result's error field is left
        // untouched.
        if (ctx.ScopeBox.ScopeBoxElem == null) return;
        ScopeBoxOpt optData = new ScopeBoxOpt
        {
            ScopeBox = ctx.ScopeBox.ScopeBoxElem
        };
        // The condition's rule is the code generated from the option's safe name. From planes come
        // from the context's From planes and To planes from its destination To planes.
        ScopeBoxOptCond optCond = new ScopeBoxOptCond(optData, "")
        {
            Rule = RdoNamingService.GenerateCode(ctx.Inputs.SafeName),
            FromPlane1 = ctx.ScopeBox.FromPlane1,
            FromPlane2 = ctx.ScopeBox.FromPlane2,
            ToPlane1 = ctx.ScopeBox.DestToPlane1,
            ToPlane2 = ctx.ScopeBox.DestToPlane2
        };
        // The intersection point is computed only when both planes of a pair exist, and the
        // matching Set flag is true only if an intersection was actually found, so a pair of
        // parallel or otherwise non-intersecting planes leaves it false.
        if (ctx.ScopeBox.FromPlane1 != null && ctx.ScopeBox.FromPlane2 != null)
        {
            optCond.xyzFrom = ProjectTools.GetIntersect(
                ProjectTools.GetLineFromRefPlane(ctx.ScopeBox.FromPlane1),
                ProjectTools.GetLineFromRefPlane(ctx.ScopeBox.FromPlane2));
            optCond.FromPlanesSet = optCond.xyzFrom != null;
        }
        if (ctx.ScopeBox.DestToPlane1 != null && ctx.ScopeBox.DestToPlane2 != null)
        {
            optCond.xyzTo = ProjectTools.GetIntersect(
                ProjectTools.GetLineFromRefPlane(ctx.ScopeBox.DestToPlane1),
                ProjectTools.GetLineFromRefPlane(ctx.ScopeBox.DestToPlane2));
            optCond.ToPlanesSet = optCond.xyzTo != null;
        }
        Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(SaveScopeBoxOptionData)}: [{ctx.Inputs.TargetOptionName}] Plane diagnostic - " +
            $"FromPlane1={(ctx.ScopeBox.FromPlane1 != null ? ctx.ScopeBox.FromPlane1.Id.Value.ToString() : "null")} " +
            $"FromPlane2={(ctx.ScopeBox.FromPlane2 != null ? ctx.ScopeBox.FromPlane2.Id.Value.ToString() : "null")} " +
            $"ToPlane1={(ctx.ScopeBox.DestToPlane1 != null ? ctx.ScopeBox.DestToPlane1.Id.Value.ToString() : "null")} " +
            $"ToPlane2={(ctx.ScopeBox.DestToPlane2 != null ? ctx.ScopeBox.DestToPlane2.Id.Value.ToString() : "null")}");
        Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(SaveScopeBoxOptionData)}: [{ctx.Inputs.TargetOptionName}] xyzFrom={(optCond.xyzFrom != null ? $"({optCond.xyzFrom.X:F2},{optCond.xyzFrom.Y:F2})" : "null")} " +
            $"xyzTo={(optCond.xyzTo != null ? $"({optCond.xyzTo.X:F2},{optCond.xyzTo.Y:F2})" : "null")} " +
            $"FromPlanesSet={optCond.FromPlanesSet} ToPlanesSet={optCond.ToPlanesSet}");
        // Existing conditions are cleared so the saved option carries exactly this one condition.
        optData.Conditions.Clear();
        optData.Conditions.Add(optCond);
        string saveOptionError = string.Empty;
        // Errors are reported through the ref string rather than by exception. Any non-empty text
        // is stored as FatalError even though the elements and scope box already exist in the
        // document.
        OptionTools.SaveScopeBoxOption(ctx.Inputs.DestDoc, optData, ref saveOptionError);
        if (!string.IsNullOrEmpty(saveOptionError))
        {
            ctx.Inputs.Result.FatalError = $"Elements and scope box created, but {"could not save GarbeRen option data"}: {saveOptionError}";
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(SaveScopeBoxOptionData)}: {ctx.Inputs.Result.FatalError}");
        }
    }

    private static void RunSolveReadinessDiagnostics(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RunSolveReadinessDiagnostics)}");
        try
        {
            int solveViewCount = 0;
            // Counts non-template plan views that carry a valid entity of the SolveView schema. It
            // only logs and changes no document or result state.
            foreach (ViewPlan dv in new FilteredElementCollector(ctx.Inputs.DestDoc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>())
            {
                if (dv == null || !dv.IsValidObject || dv.IsTemplate)
                    continue;
                try
                {
                    IElementDao detailEntity = ElementDaoFactory.Create(dv);
                    if (detailEntity.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)detailEntity)).IsValid())
                        solveViewCount++;
                }
                catch (Exception ex15)
                {
                    // A view whose entity lookup throws is logged at debug level and simply not
                    // counted, so one bad view does not stop the scan.
                    ProjectData.SetProjectError(ex15);
                    Exception dex = ex15;
                    Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RunSolveReadinessDiagnostics)}: View '{dv.Name}' lacks SolveView schema entity - {dex.Message}");
                    ProjectData.ClearProjectError();
                }
            }
            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(RunSolveReadinessDiagnostics)}: [{ctx.Inputs.TargetOptionName}] DIAG-C SolveViews={solveViewCount} in destDoc");
            // A count of zero produces only a warning; the conversion is not marked as failed.
            if (solveViewCount == 0)
                Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(RunSolveReadinessDiagnostics)}: [{ctx.Inputs.TargetOptionName}] DIAG-C WARNING - no Solve Views in destDoc. Solve cannot collect elements.");
        }
        catch (Exception ex16)
        {
            ProjectData.SetProjectError(ex16);
            Exception ex2 = ex16;
            Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(RunSolveReadinessDiagnostics)}: [{ctx.Inputs.TargetOptionName}] Solve-readiness diagnostics failed - {ex2.Message}");
            ProjectData.ClearProjectError();
        }
    }
    private static void PopulateConversionResult(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(PopulateConversionResult)}");
        Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(PopulateConversionResult)}: Converted '{ctx.Inputs.TargetOptionName}' - " +
            $"{ctx.Inputs.Result.ModelElementsCopied} model elements actually copied " +
            $"({ctx.ModelCollection.DesignOptionElemIds.Count} DO (Design Option) + " +
            $"{ctx.ModelCollection.MainModelElemIds.Count} MM (Main Model) attempted). " +
            $"Views={ctx.Inputs.Result.ViewsGrouped}/{ctx.Inputs.Result.ViewsAttempted}. " +
            $"ScopeBox={ctx.ScopeBox.ScopeBoxElem != null}");
        ctx.Inputs.Result.ScopeBox = ctx.ScopeBox.ScopeBoxElem;
        ctx.Inputs.Result.ScopeBoxCreated = ctx.ScopeBox.ScopeBoxElem != null;
        // ModelElementCount counts only the Design Option ids. Main Model ids appear in the log
        // line above but are not added in here.
        ctx.Inputs.Result.ModelElementCount = ctx.ModelCollection.DesignOptionElemIds.Count;
        // The detail count is the sum of the per-view id lists; an empty dictionary gives 0.
        ctx.Inputs.Result.DetailElementCount = ctx.DetailCollection.PerViewDetailIds.Values.Sum(v => v.Count);
    }

    private static void SaveAndDiagnose(RdoConvertContext ctx)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(SaveAndDiagnose)}");
        ctx.Inputs.StepCallback?.Invoke("Saving GarbeRen option data…", 7);

        // Saving runs first; an exception escaping it would skip the diagnostics and the result
        // population below.
        SaveScopeBoxOptionData(ctx);

        // The Solve-view diagnostics run only when a scope box exists, which is the same condition
        // under which option data was saved.
        if (ctx.ScopeBox.ScopeBoxElem != null)
            RunSolveReadinessDiagnostics(ctx);

        // The result is filled in last, so it reflects the scope box and any FatalError set during
        // saving.
        PopulateConversionResult(ctx);
    }


    // ------------------------------------------------------------------
    // Floor-plan selection helpers
    // ------------------------------------------------------------------

    // Returns a preference score for a view by type and name.
    // Higher scores indicate more preferred floor plans.
    private static int ScoreFloorPlanView(ViewType viewType, string viewName)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ScoreFloorPlanView)}");
        // viewName must not be null, since every name test below dereferences it.
        bool isFloorPlan = viewType == ViewType.FloorPlan;
        bool nameContainsFloorPlan = viewName.IndexOf("floor plan", StringComparison.OrdinalIgnoreCase) >= 0;
        bool hasDndPrefix = viewName.StartsWith("DND_", StringComparison.OrdinalIgnoreCase);
        bool nameContainsCeiling = viewName.IndexOf("ceiling", StringComparison.OrdinalIgnoreCase) >= 0;
        bool hasUnderscore = viewName.Contains("_");
        bool hasDigits = viewName.Any(c => char.IsDigit(c));

        // Prefers Floor Plans with the word "Floor Plan" in its name, no underscore, w/o digits
        if (isFloorPlan && nameContainsFloorPlan && !hasUnderscore && !hasDigits)
            return 6;

        // Prefers Floor Plans with the word "Floor Plan" in its name and no underscore
        if (isFloorPlan && nameContainsFloorPlan && !hasUnderscore)
            return 5;
        // Floor Plans with the word "Floor Plan" in its name
        if (isFloorPlan && nameContainsFloorPlan)
            return 4;
        // Any other Floor Plan
        if (isFloorPlan)
            return 3;
        // Other views that are neither DND nor ceiling views
        if (!hasDndPrefix && !nameContainsCeiling)
            return 2;
        // Last priority: DND/ceiling views
        return 1;
    }

    /// <summary>
    /// Elevation view names may carry an option-code prefix: at least six
    /// uppercase letters, digits or underscores (containing a digit) followed
    /// by whitespace, e.g. "C58W2X8M SE3" or "A12G2XHA SW2".
    /// Facade-prefixed names are excluded:
    ///   "A1_SE3"          -> cluster-prefix (single letter + digit + underscore)
    ///   "B2-NW4"          -> cluster-prefix (letter + digit + hyphen)
    /// </summary>
    private static bool IsOptionCodeElevation(string viewName)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(IsOptionCodeElevation)}");
        // Null or empty names are never treated as option-coded.
        if (string.IsNullOrEmpty(viewName)) return false;
        // The facade check ignores case, so "a1_SE3" is excluded too, while the option-code
        // pattern below has no IgnoreCase and accepts only uppercase. Example: "C58W2X8M SE3"
        // passes the facade check because the letter and digits are followed by "W" rather than
        // "_" or "-".
        if (FacadePrefixPattern.IsMatch(viewName)) return false;
        // The run of at least six allowed characters must be followed directly by whitespace.
        // "C58W2X8M SE3" matches eight characters, "AB12 X" fails with only four, and the
        // underscore in the class lets names like "AB_123 N" qualify.
        Match m = Regex.Match(viewName, @"^([A-Z0-9_]{6,})\s+", RegexOptions.None);
        // A prefix with no digit, such as "ABCDEF North", is rejected even though it matches the
        // pattern.
        return m.Success && m.Groups[1].Value.Any(c => char.IsDigit(c));
    }

    /// <summary>
    /// Project a world-space translation into a view's in-plane
    /// (Right, Up) space.
    /// </summary>
    private static XYZ ComputeElevationInPlaneTranslation(XYZ rightDirection, XYZ upDirection, XYZ worldTranslation)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ComputeElevationInPlaneTranslation)}");
        // Each component is the dot product with an axis. With unit, perpendicular right and up
        // vectors, the result is the translation with its depth component removed. Example: right
        // (1,0,0), up (0,0,1) and translation (10,5,3) give (10,0,3).
        double dotRight = worldTranslation.DotProduct(rightDirection);
        double dotUp = worldTranslation.DotProduct(upDirection);
        return rightDirection.Multiply(dotRight).Add(upDirection.Multiply(dotUp));
    }


}
