/*
 * Moves or copies a set of collected model elements to a target position in a village grid, and
 * builds the scope box, reference planes and option data that tie each placement to an option
 * rule. PlaceQuadrant is the single entry point. It runs validation, translation math, template
 * lookup, rule-code registration in garberen.xml and then ExecutePlacement, in that order, and
 * each step reads values the earlier ones wrote to the shared MasterProjectContext. Three modes
 * branch through the code: a new quadrant moves the originals and may add stepped copies;
 * add-to-existing reuses a chosen scope box and its planes; add-child-option leaves the parent in
 * place, copies N children beside it and then deletes the originals. Revit edits run in short
 * transactions gathered into transaction groups, so a placement, copy or child that fails before
 * its group is assimilated rolls back as a unit, and grid bookkeeping is saved last.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

internal static class MasterProjectService
{
    private static void SuppressWarnings(Autodesk.Revit.DB.Transaction tr)
    {
        // Installs a MasterProjectFailurePreprocessor on the transaction's failure handling
        // options by reading the options, changing them and writing them back. The transactions
        // that move, copy, delete or configure elements call this before Start; the grid-data
        // transaction in SaveVillageGridData does not.
        var failureHandlingOptions = tr.GetFailureHandlingOptions();
        failureHandlingOptions.SetFailuresPreprocessor(new MasterProjectFailurePreprocessor());
        tr.SetFailureHandlingOptions(failureHandlingOptions);
    }

    // ══════════════════════════════════════════════════════════════════════════
    //  SECTION 1 — Public entry point
    // ══════════════════════════════════════════════════════════════════════════

    internal static bool PlaceQuadrant(MasterProjectContext ctx)
    {
        // The order matters. ValidateInputs must run first because in add-to-existing mode it
        // fills FromPlaneX/Y, which ComputeTranslation reads. Both translation branches fill
        // SourceBoundingBox, which ValidateScopeBoxTemplate passes to the scope box lookup.
        // EnsureOptSelsExist runs before any change to the Revit document, so its garberen.xml
        // entries are written even when ExecutePlacement fails later. The result is false on any
        // validation or template failure; otherwise it is whatever ExecutePlacement reports.
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(PlaceQuadrant))}");
        if (!MasterProjectService.ValidateInputs(ctx)) return false;
        // AddChildOption computes its own scope box bounding box; skip the
        // parent-quadrant translation it would otherwise apply here.
        if (ctx.Mode != MasterProjectPlacementMode.AddChildOption)
            MasterProjectService.ComputeTranslation(ctx);
        else
        {
            // Child mode still needs the source extents for the template lookup that follows.
            // Translation is zeroed because child mode never moves the collected elements; each
            // child carries its own offset instead.
            ctx.SourceBoundingBox = RdoScopeBoxManager.ComputeUnionBoundingBox(ctx.Doc, ctx.CollectedElemIds);
            ctx.Translation = XYZ.Zero;
        }

        if (!MasterProjectService.ValidateScopeBoxTemplate(ctx)) return false;
        MasterProjectService.EnsureOptSelsExist(ctx);
        // ExecutePlacement returns true only when ctx.ErrorMessage is still empty after all of its
        // steps.
        return MasterProjectService.ExecutePlacement(ctx);
    }

    /// <summary>
    /// Collects unique rule codes from all quadrants and copies, checks garberen.xml
    /// for missing OptSels, and creates any missing ones under an existing OptGroup.
    /// Called before ExecutePlacement but after ValidateInputs so ToPlaneX/Y are set.
    /// </summary>
    private static void EnsureOptSelsExist(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(EnsureOptSelsExist))}");
        try
        {
            // Works on the garberen.xml path resolved for the document. An unresolved or missing
            // file turns the whole step into a logged no-op, and because the method returns
            // nothing, placement goes on regardless.
            var lspecFile = GarbeRenDefaults.GetGarbeRenXML(ctx.Doc);
            if (string.IsNullOrEmpty(lspecFile) || !File.Exists(lspecFile))
            {
                Logger.LogWarning($"{(nameof(MasterProjectService))}.{(nameof(EnsureOptSelsExist))}: garberen.xml not found — cannot create OptSels");
                return;
            }

            // Collect all rule codes from parent + copies
            var allCodes = CollectAllRuleCodes(ctx);

            // Get existing OptSel codes from garberen.xml
            var existingCodes = GetExistingOptSelCodes(lspecFile);

            // Find missing codes
            var missingCodes = allCodes
                .Where(c => !existingCodes.Contains(c))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();

            // Example: RuleCode Q1 with CopyCount 2 and CopyRuleCodes [Q1B] yields Q1, Q1B and
            // Q1_COPY2. If garberen.xml already holds q1, only Q1B and Q1_COPY2 are missing,
            // because both the lookup set and Distinct ignore case. For the same reason a pair
            // such as X1 and x1 is created once, under the first spelling.
            if (missingCodes.Count == 0)
            {
                Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(EnsureOptSelsExist))}: All rule codes already exist in garberen.xml");
                return;
            }

            // Get or create OptGroup
            var optGroup = GetOrCreateMasterProjectOptGroup(lspecFile);

            // Create missing OptSels and add to garberen.xml
            foreach (var code in missingCodes)
            {
                // Each new OptSel passes the code as both of its first two constructor arguments
                // and joins the same group. AddOptSel is called once per missing code.
                var optSel = new GarbeRen.Common.Models.OptSel(code, code, false) { OptGroup = optGroup };
                GarbeRen.Common.GarbeRenXml.AddOptSel(lspecFile, optSel);
                Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(EnsureOptSelsExist))}: Created OptSel '{code}' in group '{optGroup.Name}'");
            }
        }
        catch (Exception ex)
        {
            // Any exception from reading or writing garberen.xml is logged as a warning and
            // swallowed, so placement never stops here. The ProjectData calls only set and clear
            // the Visual Basic error state around the log call.
            ProjectData.SetProjectError(ex);
            Logger.LogWarning($"{(nameof(MasterProjectService))}.{(nameof(EnsureOptSelsExist))}: {ex.Message}");
            ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Collects the parent rule code plus all copy and child rule codes, as the copies and
    /// children are saved under them: the dialog's entry, else the generated fallback.
    /// </summary>
    private static List<string> CollectAllRuleCodes(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CollectAllRuleCodes))}");
        var codes = new List<string>();

        // Parent rule code (from quadrant selection)
        codes.Add(ctx.RuleCode);

        // Copy rule codes (from copy dialog); copies are made only for a new quadrant
        if (ctx.Mode == MasterProjectPlacementMode.NewQuadrant)
            for (var i = 0; i < ctx.CopyCount; i++)
                codes.Add(MasterProjectService.ResolveCopyRule(ctx, i, i + 1));

        // Child rule codes (from Add Child Option dialog)
        if (ctx.Mode == MasterProjectPlacementMode.AddChildOption)
            for (var i = 0; i < ctx.ChildCount; i++)
                codes.Add(MasterProjectService.ResolveChildRule(ctx, i, i + 1));

        // The list may contain duplicates, such as a per-copy entry equal to the parent code; the
        // caller removes them. In add-to-existing mode only the parent code is returned, because
        // neither loop runs.
        return codes;
    }

    /// <summary>
    /// Reads all OptSel codes from garberen.xml into a case-insensitive set.
    /// </summary>
    private static HashSet<string> GetExistingOptSelCodes(string lspecFile)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(GetExistingOptSelCodes))}");
        // The true argument is passed through to GetOptSels unchanged. A null result is treated as
        // an empty file, and entries with empty codes are skipped so they never count as present.
        var optSels = GarbeRen.Common.GarbeRenXml.GetOptSels(lspecFile, true);
        var codes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        if (optSels != null)
        {
            foreach (var optSel in optSels)
            {
                if (!string.IsNullOrEmpty(optSel.Code))
                    codes.Add(optSel.Code);
            }
        }

        return codes;
    }

    /// <summary>
    /// Finds or creates a "Master Project" OptGroup in garberen.xml.
    /// </summary>
    private static GarbeRen.Common.Models.OptGroup GetOrCreateMasterProjectOptGroup(string lspecFile)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(GetOrCreateMasterProjectOptGroup))}");
        // Check for existing "Master Project" group
        var groups = GarbeRen.Common.GarbeRenXml.GetOptGroups(lspecFile, null, null, true);
        // The name match here is ordinal and case-sensitive, unlike the case-insensitive OptSel
        // code comparison. A group whose name differs only in case is therefore not matched, and a
        // new group with the exact name is added.
        const string groupName = "Master Project";
        GarbeRen.Common.Models.OptGroup? existingGroup = null;
        if (groups != null)
            existingGroup = groups.FirstOrDefault(og =>
                string.Compare(og.Name, groupName, StringComparison.Ordinal) == 0);

        if (existingGroup != null)
            return existingGroup;

        // Create new OptGroup
        var newGroup = new GarbeRen.Common.Models.OptGroup(false) { Name = groupName };
        // The in-memory group object is returned after AddOptGroup, and EnsureOptSelsExist
        // attaches it to every OptSel it creates.
        GarbeRen.Common.GarbeRenXml.AddOptGroup(lspecFile, newGroup);
        Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(GetOrCreateMasterProjectOptGroup))}: Created OptGroup '{groupName}'");
        return newGroup;
    }

    // ══════════════════════════════════════════════════════════════════════════
    //  SECTION 2 — Validation
    // ══════════════════════════════════════════════════════════════════════════

    private static bool ValidateInputs(MasterProjectContext ctx)
    {
        // Checks run in a fixed order and stop at the first failure, each leaving a user-facing
        // message in ctx.ErrorMessage. Child mode may have no target quadrant because it does not
        // occupy a grid cell of its own. The last check has a side effect: in add-to-existing mode
        // it fills FromPlaneX and FromPlaneY from the chosen scope box, and ComputeTranslation
        // needs those values.
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ValidateInputs))}");
        if (ctx.Doc == null)
        {
            ctx.ErrorMessage = "No active document.";
            return false;
        }
        if (ctx.CollectedElemIds == null || ctx.CollectedElemIds.Count == 0)
        {
            ctx.ErrorMessage = "No elements collected inside the boundary polygon.";
            return false;
        }
        if (ctx.Mode != MasterProjectPlacementMode.AddChildOption && ctx.TargetQuadrant == null)
        {
            ctx.ErrorMessage = "No target quadrant selected.";
            return false;
        }
        if (string.IsNullOrEmpty(ctx.RuleCode))
        {
            ctx.ErrorMessage = "No option rule code specified.";
            return false;
        }
        if (ctx.ToPlaneX == null || ctx.ToPlaneY == null)
        {
            ctx.ErrorMessage = "To reference planes (common content origin) are not set. Please set up two intersecting reference planes as the project origin.";
            return false;
        }
        if (ctx.Mode == MasterProjectPlacementMode.AddToExistingScopeBox && !MasterProjectService.ResolveExistingScopeBoxPlanes(ctx))
        {
            ctx.ErrorMessage = "The selected scope box has no associated reference planes to align to. Add-to-existing reuses the scope box's own planes; please pick a scope box that has reference planes.";
            return false;
        }
        return true;
    }

    private static bool ResolveExistingScopeBoxPlanes(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ResolveExistingScopeBoxPlanes))}");
        // Fails fast when no scope box was chosen. Otherwise each element returned for the scope
        // box is offered to AdoptScopeBoxPlaneAsFromPlane. Success requires both axes to hold a
        // plane; with one axis alone the result is false, and ValidateInputs reports it. A null
        // plane list leaves the From planes as they were.
        if (ctx.ExistingScopeBoxId == null || ctx.ExistingScopeBoxId == ElementId.InvalidElementId)
            return false;

        var planes = OptionTools.GetScopeBoxPlanes(ctx.Doc, ctx.ExistingScopeBoxId);
        if (planes != null)
        {
            foreach (var plane in planes)
                MasterProjectService.AdoptScopeBoxPlaneAsFromPlane(ctx, plane);
        }

        Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(ResolveExistingScopeBoxPlanes))}: " +
                       $"FromPlaneX={(ctx.FromPlaneX != null ? ctx.FromPlaneX.Id.Value.ToString() : "null")} " +
                       $"FromPlaneY={(ctx.FromPlaneY != null ? ctx.FromPlaneY.Id.Value.ToString() : "null")}");

        return ctx.FromPlaneX != null && ctx.FromPlaneY != null;
    }

    private static void AdoptScopeBoxPlaneAsFromPlane(MasterProjectContext ctx, Element planeElem)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(AdoptScopeBoxPlaneAsFromPlane))}");
        // Elements that are not reference planes are ignored.
        if (!(planeElem is ReferencePlane plane))
            return;
        try
        {
            var normal = plane.GetPlane().Normal;
            // Classification uses the plane normal. A normal of (1,0,0) marks an X plane and
            // (0,1,0) a Y plane. A 45-degree normal (0.707,0.707) fails the strict greater-than
            // and is taken as Y. Only the first plane per axis is kept, because the null checks
            // refuse to overwrite.
            if (Math.Abs(normal.X) > Math.Abs(normal.Y))
            {
                if (ctx.FromPlaneX == null) ctx.FromPlaneX = plane;
            }
            else
            {
                if (ctx.FromPlaneY == null) ctx.FromPlaneY = plane;
            }
        }
        catch (Exception ex)
        {
            // A plane whose geometry cannot be read is logged and skipped, leaving that axis open
            // for a later plane in the list.
            ProjectData.SetProjectError(ex);
            Logger.LogWarning($"{(nameof(MasterProjectService))}.{(nameof(AdoptScopeBoxPlaneAsFromPlane))}: Could not classify plane Id={plane.Id.Value} — {ex.Message}");
            ProjectData.ClearProjectError();
        }
    }

    // ══════════════════════════════════════════════════════════════════════════
    //  SECTION 3 — Translation math
    // ══════════════════════════════════════════════════════════════════════════

    private static void ComputeTranslation(MasterProjectContext ctx)
    {
        // Writes three results to ctx. SourceBoundingBox holds the union extents of the collected
        // elements. PlacementBaseX/Y hold the target center, which SaveVillageGridData stores
        // later. Translation is the XY shift from the To origin to that target, with Z held at
        // zero so nothing moves vertically.
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ComputeTranslation))}");

        // ── Step 1: Compute boundary extents from collected elements ──────
        ctx.SourceBoundingBox = RdoScopeBoxManager.ComputeUnionBoundingBox(ctx.Doc, ctx.CollectedElemIds);

        // ── Step 2: Compute To origin — intersection of the two To planes ──
        // This is the common world origin for this project. Every placement is
        // made relative to it using the reference plane distances measured by the
        // designer in the project file.
        XYZ toOrigin = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ctx.ToPlaneX), ProjectTools.GetLineFromRefPlane(ctx.ToPlaneY));
        // When GetIntersect returns null, as with parallel To planes, the world origin is used,
        // and the translation then equals the target position itself.
        if (toOrigin == null)
        {
            Logger.LogWarning($"{(nameof(MasterProjectService))}.{(nameof(ComputeTranslation))}: To planes do not intersect — using (0,0,0)");
            toOrigin = XYZ.Zero;
        }

        // ── Step 3: Compute target world position ──────────────────────────
        // For Add To Existing Scope Box the target is the scope box's existing
        // From-plane intersection, so the child lands inside that scope box.
        double x, y;
        if (ctx.Mode == MasterProjectPlacementMode.AddToExistingScopeBox)
        {
            XYZ existingFrom = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ctx.FromPlaneX), ProjectTools.GetLineFromRefPlane(ctx.FromPlaneY));
            // The same fallback applies one level down. If the scope box's own From planes do not
            // meet, the To origin is used instead, which makes the translation (0,0,0).
            if (existingFrom == null)
            {
                Logger.LogWarning($"{(nameof(MasterProjectService))}.{(nameof(ComputeTranslation))}: Existing scope box planes do not intersect — using To origin");
                existingFrom = toOrigin;
            }
            x = existingFrom.X;
            y = existingFrom.Y;
            // Reflect the actual position on the grid-quadrant position object so it's correct in memory
            ctx.TargetQuadrant.CenterX = x;
            ctx.TargetQuadrant.CenterY = y;
        }
        else
        {
            // With no placements the target is the quadrant center itself. Otherwise the new
            // placement is stacked past the outermost existing one. Example: for Right, with
            // centers at X 100 and 210 and a gap of 110, x = 210 + 110 = 320 while y stays at the
            // quadrant center. A gap of zero or less falls back to 110.
            double xCenter = ctx.TargetQuadrant.CenterX;
            double yCenter = ctx.TargetQuadrant.CenterY;
            x = xCenter;
            y = yCenter;
            if (ctx.TargetQuadrant.Placements != null && ctx.TargetQuadrant.Placements.Count > 0)
            {
                double gap = ctx.CopyGapFeet > 0 ? ctx.CopyGapFeet : 110.0;
                List<QuadrantPlacement> placements = ctx.TargetQuadrant.Placements;
                switch (ctx.TargetQuadrant.StackDirection)
                {
                    case ChildStackDirection.Right:
                        x = placements.Max<QuadrantPlacement>(p => p.CenterX) + gap;
                        y = yCenter;
                        break;
                    case ChildStackDirection.Left:
                        x = placements.Min<QuadrantPlacement>(p => p.CenterX) - gap;
                        y = yCenter;
                        break;
                    case ChildStackDirection.Up:
                        y = placements.Max<QuadrantPlacement>(p => p.CenterY) + gap;
                        x = xCenter;
                        break;
                    // Any direction other than Right, Left or Up lands here and stacks downward
                    // from the lowest center.
                    default: // Down
                        y = placements.Min<QuadrantPlacement>(p => p.CenterY) - gap;
                        x = xCenter;
                        break;
                }
            }
        }

        // Store target position on context for saving later
        ctx.PlacementBaseX = x;
        ctx.PlacementBaseY = y;

        // ── Step 4: Translation vector ─────────────────────────────────────
        ctx.Translation = new XYZ(x - toOrigin.X, y - toOrigin.Y, 0.0);

        // Example: a To origin of (10, 20) and a target of (320, 50) give a translation of (310,
        // 30, 0). MoveElementsToQuadrant and PositionScopeBoxAndPlanes both apply this shift.
        Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(ComputeTranslation))}: " +
                       $"To origin=({toOrigin.X:F2},{toOrigin.Y:F2}) → " +
                       $"target=({x:F2},{y:F2}) " +
                       $"mode={ctx.Mode} " +
                       $"translation=({ctx.Translation.X:F2},{ctx.Translation.Y:F2})");
    }

    private static bool ValidateScopeBoxTemplate(MasterProjectContext ctx)
    {
        // GetAnyScopeBox receives the source extents and a null third argument. Whatever it
        // returns becomes the template from which the new scope box, every copy's scope box and
        // every child's scope box are copied. A null result ends the run before any change to the
        // Revit document.
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ValidateScopeBoxTemplate))}");

        // Find any scope box to use as the template
        var found = RdoScopeBoxManager.GetAnyScopeBox(ctx.Doc, ctx.SourceBoundingBox, null);

        if (found == null)
        {
            ctx.ErrorMessage = "No scope box found in the document. Please create at least one scope box before running this command.";
            Logger.LogWarning($"{(nameof(MasterProjectService))}.{(nameof(ValidateScopeBoxTemplate))}: {ctx.ErrorMessage}");
            return false;
        }

        ctx.TemplateScopeBox = found;
        return true;
    }

    // ══════════════════════════════════════════════════════════════════════════
    //  SECTION 4 — Revit placement
    // ══════════════════════════════════════════════════════════════════════════

    private static bool ExecutePlacement(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ExecutePlacement))}");
        // Runs in two stages. The parent's element edits sit in one TransactionGroup whose
        // Assimilate folds the inner transactions into a single undo entry; any exception rolls
        // them all back, sets ErrorMessage and returns false. Option data, copies, children and
        // grid data come after the group, each with its own error handling, so a failure there no
        // longer undoes the parent.
        Document doc = ctx.Doc;

        // ── Operations 1-4: parent quadrant placement (single transaction group) ──
        using (var transactions = new TransactionGroup(doc, "Master Project: Place Quadrant"))
        {
            transactions.Start();
            try
            {
                // Child options leave the parent geometry where it is
                if (ctx.Mode != MasterProjectPlacementMode.AddChildOption)
                {
                    // Op 1: Disjoin walls at boundary + unpin, then move collected elements
                    MasterProjectService.DisjoinWallsAtBoundary(ctx);
                    // Disjoining runs first, so boundary walls are unjoined and pinned elements
                    // unpinned before the move. Its own errors are only logged, whereas a failed
                    // move throws and rolls back the whole group.
                    MasterProjectService.MoveElementsToQuadrant(ctx);

                    if (ctx.Mode == MasterProjectPlacementMode.AddToExistingScopeBox)
                    {
                        // Reuse the existing scope box and its existing From-plane association
                        // instead of copying/creating anything new.
                        ctx.NewScopeBoxId = ctx.ExistingScopeBoxId;
                        // Both ids point at the chosen scope box. SaveScopeBoxOptionData later
                        // writes the option onto it, together with the From planes that
                        // ValidateInputs picked from it.
                        ctx.NewScopeBox = ctx.Doc.GetElement(ctx.ExistingScopeBoxId);
                    }
                    else
                    {
                        // Op 2: Copy scope box template (unmoved)
                        // Op 3: Create From reference planes (unmoved)
                        // Op 4: Set From plane offsets
                        MasterProjectService.CopyScopeBoxTemplate(ctx);
                        // These calls depend on each other through ctx. The template copy sets
                        // NewScopeBoxId, CreateFromPlanes sets FromPlaneX/Y, the positioning step
                        // moves both by Translation, and configuration renames the planes and
                        // associates them with the new scope box.
                        MasterProjectService.CreateFromPlanes(ctx);
                        MasterProjectService.PositionScopeBoxAndPlanes(ctx);
                        MasterProjectService.ConfigureScopeBoxAndPlanes(ctx);
                    }
                }

                // In child mode the group is started and assimilated with no inner transactions.
                transactions.Assimilate();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                // RollBack undoes every inner transaction already committed in the group,
                // including the element move and the scope box copy.
                transactions.RollBack();
                ctx.ErrorMessage = $"Placement failed: {ex2.Message}";
                Logger.LogError($"{(nameof(MasterProjectService))}.{(nameof(ExecutePlacement))}", ex2);
                bool flag = false;
                ProjectData.ClearProjectError();
                return flag;
            }
        }

        if (ctx.Mode == MasterProjectPlacementMode.AddChildOption)
        {
            // Child placements are counted in CreateSingleChild
            ctx.TotalPlacementsCreated = 0;
            // CreateAllChildren relies on the counter starting at zero, because it deletes the
            // originals only when at least one finished child has raised it.
            MasterProjectService.CreateAllChildren(ctx);
        }
        else
        {
            // ── Operation 5: Save option data, optionally create additional copies ──
            MasterProjectService.SaveScopeBoxOptionData(ctx);
            // The parent counts as one placement even if its option save failed; each finished
            // copy adds one more.
            ctx.TotalPlacementsCreated = 1;
            // Copies are made only for a new quadrant, never in add-to-existing mode.
            if (ctx.Mode == MasterProjectPlacementMode.NewQuadrant && ctx.CopyCount > 0)
                MasterProjectService.CreateAdditionalCopies(ctx);
        }

        // ── Operation 6: Save village grid data ────────────────────────────
        MasterProjectService.SaveVillageGridData(ctx);

        // Success is judged only by ErrorMessage. SaveScopeBoxOptionData sets it on failure, while
        // failed copies or children are just logged and do not turn the result false.
        bool isSuccess = string.IsNullOrEmpty(ctx.ErrorMessage);

        return isSuccess;
    }

    /// <summary>
    /// Creates N copies, each a complete repeat of ops 1-4 with its own
    /// geometry, scope box and From-planes at a stepped offset from the parent.
    /// </summary>
    private static void CreateAdditionalCopies(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CreateAdditionalCopies))}");
        Document doc = ctx.Doc;
        // A CopyCount of 0 gives num = -1, so the loop does not run. Each copy handles its own
        // errors, so one failed copy does not stop the next.
        var num = checked(ctx.CopyCount - 1);
        for (var copyIndex = 0; copyIndex <= num; copyIndex = checked(copyIndex + 1))
            MasterProjectService.CreateSingleCopy(ctx, doc, copyIndex);
    }

    /// <summary>
    /// Resolves a copy's option rule code: the copy dialog's per-copy entry
    /// when present, otherwise an auto-generated fallback.
    /// </summary>
    private static string ResolveCopyRule(MasterProjectContext ctx, int copyIndex, int copyNumber)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ResolveCopyRule))}");
        // Example with RuleCode Q1 and CopyRuleCodes ["", "QX"]: index 0 has an empty entry and
        // gives Q1_COPY1, index 1 gives QX, and index 2 lies past the list and gives Q1_COPY3.
        // CollectAllRuleCodes and CreateSingleCopy both call this, so the codes registered in
        // garberen.xml match those saved on the copies.
        if (copyIndex < ctx.CopyRuleCodes.Count && !string.IsNullOrEmpty(ctx.CopyRuleCodes[copyIndex]))
            return ctx.CopyRuleCodes[copyIndex];
        return $"{ctx.RuleCode}_COPY{copyNumber}";
    }

    /// <summary>
    /// Creates a single copy: geometry → scope box → From-planes, then saves
    /// its option. Rolled back on its own failure without affecting
    /// already-completed copies.
    /// </summary>
    private static void CreateSingleCopy(MasterProjectContext ctx, Document doc, int copyIndex)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CreateSingleCopy))}");
        var copyNumber = checked(copyIndex + 1);
        var rule = MasterProjectService.ResolveCopyRule(ctx, copyIndex, copyNumber);
        var copyDisplayName = $"{ctx.DisplayName} Copy {copyNumber}";
        // The step grows with the copy number, so copy 1 sits one gap from the parent and copy 2
        // two gaps away. With CopyGapFeet 110, copy 2 gets a distance of 220, which ToVector turns
        // into a vector along StackDirection.
        XYZ stepVector = ChildStackDirectionExtensions.ToVector(ctx.StackDirection, copyNumber * ctx.CopyGapFeet);
        // The copy's scope box and From planes start as identity copies of the template and the To
        // planes, so they need the parent translation plus the step. The geometry is copied from
        // elements the parent move has already shifted, so it needs the step alone.
        var copyTranslation = new XYZ(ctx.Translation.X + stepVector.X, ctx.Translation.Y + stepVector.Y, 0.0);

        Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(CreateSingleCopy))}: Creating copy {copyNumber}/{ctx.CopyCount} — rule='{rule}' offset=({stepVector.X:F0},{stepVector.Y:F0})");

        // The steps must run in this order. The scope box and planes must exist before
        // PositionCopy moves them, and ConfigureCopyScopeBox renames and associates them only
        // after they have reached their place.
        using var transactions = new TransactionGroup(doc, $"Master Project: Copy {copyNumber}");
        transactions.Start();
        try
        {
            MasterProjectService.CopyMovedGeometry(ctx, doc, stepVector, copyNumber);

            Element copyScopeBox = MasterProjectService.CreateCopyScopeBox(ctx, doc, copyNumber);

            (ReferencePlane xCopyFrom, ReferencePlane yCopyFrom) = MasterProjectService.CreateCopyFromPlanes(ctx, doc, copyNumber);

            MasterProjectService.PositionCopy(doc, copyScopeBox, xCopyFrom, yCopyFrom, copyTranslation, copyNumber);

            MasterProjectService.ConfigureCopyScopeBox(doc, copyDisplayName, copyNumber, copyScopeBox, xCopyFrom, yCopyFrom);

            transactions.Assimilate();

            // SaveCopyOption runs after Assimilate. If it throws, the catch finds the group
            // already ended and skips RollBack, so the copy's geometry, scope box and planes stay
            // in the model without option data and the copy is not counted.
            MasterProjectService.SaveCopyOption(doc, ctx, copyScopeBox, rule, xCopyFrom, yCopyFrom);

            MasterProjectContext contextObj = ctx;
            MasterProjectContext masterProjectContext = contextObj;
            contextObj.TotalPlacementsCreated = checked(masterProjectContext.TotalPlacementsCreated + 1);

            Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(CreateSingleCopy))}: Copy {copyNumber} complete — rule='{rule}'");
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Exception ex2 = ex;
            // The exception is logged and swallowed, so CreateAdditionalCopies moves on to the
            // next copy.
            if (!transactions.HasEnded())
                transactions.RollBack();
            Logger.LogWarning(ex2);
            ProjectData.ClearProjectError();
        }
    }

    private static void CopyMovedGeometry(MasterProjectContext ctx, Document doc, XYZ copyOffset, int copyNumber)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CopyMovedGeometry))}");
        using var transaction = new Transaction(doc, $"Master Project: Copy elements #{copyNumber}");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        // This CopyElements overload copies within the same document and shifts the new elements
        // by the given vector in one call.
        ElementTransformUtils.CopyElements(doc, ctx.CollectedElemIds, copyOffset);
        transaction.Commit();
    }

    private static Element CreateCopyScopeBox(MasterProjectContext ctx, Document doc, int copyNumber)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CreateCopyScopeBox))}");
        Element copyScopeBox = null;
        using var transaction = new Transaction(doc, $"Master Project: Copy scope box #{copyNumber}");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        // Uses the identity transform, so the copy lands exactly on the template; PositionCopy
        // moves it later.
        ICollection<ElementId> copyResult = ElementTransformUtils.CopyElements(doc,
            new List<ElementId> { ctx.TemplateScopeBox.Id },
            doc,
            Transform.Identity,
            null);
        transaction.Commit();

        if (copyResult != null)
        {
            foreach (ElementId id in copyResult)
            {
                Element copiedElem = doc.GetElement(id);
                // Of the returned ids, the element whose category id equals the fixed value is
                // kept as the scope box. If several match, the last one wins; if none match, the
                // result is null.
                if (copiedElem != null && copiedElem.Category != null && copiedElem.Category.Id.Value == -2006000L)
                    copyScopeBox = copiedElem;
            }
        }
        return copyScopeBox;
    }

    private static (ReferencePlane, ReferencePlane) CreateCopyFromPlanes(MasterProjectContext ctx, Document doc, int copyNumber)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CreateCopyFromPlanes))}");
        ReferencePlane xCopyFrom = null;
        ReferencePlane yCopyFrom = null;
        using var transaction = new Transaction(doc, $"Master Project: Create From planes #{copyNumber}");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        // Both project To planes are duplicated in place and then sorted by PlaneAxis: 1 fills the
        // X slot, 2 fills the Y slot, and 0 (unreadable) is dropped. If both copies classify to
        // the same axis, the later one wins and the other slot stays null.
        ICollection<ElementId> copyResult = ElementTransformUtils.CopyElements(doc,
            new List<ElementId> { ctx.ToPlaneX.Id, ctx.ToPlaneY.Id },
            doc,
            Transform.Identity,
            null);
        transaction.Commit();

        if (copyResult != null)
        {
            foreach (ElementId id in copyResult)
            {
                var refPlane = doc.GetElement(id) as ReferencePlane;
                if (refPlane == null)
                    continue;
                int axis = MasterProjectService.PlaneAxis(refPlane);
                if (axis == 1) xCopyFrom = refPlane;
                else if (axis == 2) yCopyFrom = refPlane;
            }
        }
        return (xCopyFrom, yCopyFrom);
    }

    private static void PositionCopy(Document doc, Element copyScopeBox, ReferencePlane xCopyFrom, ReferencePlane yCopyFrom, XYZ copyTranslation, int copyNumber)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(PositionCopy))}");
        ElementId scopeBoxId = copyScopeBox?.Id;
        using var transaction = new Transaction(doc, $"Master Project: Position copy #{copyNumber}");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        // A null scope box or plane is skipped rather than moved, so a partial copy is still
        // positioned as far as it exists.
        if (scopeBoxId != null)
            ElementTransformUtils.MoveElements(doc, new List<ElementId> { scopeBoxId }, copyTranslation);

        if (xCopyFrom != null || yCopyFrom != null)
        {
            var idsToMove = new List<ElementId>();
            if (xCopyFrom != null) idsToMove.Add(xCopyFrom.Id);
            if (yCopyFrom != null) idsToMove.Add(yCopyFrom.Id);
            // The scope box and planes get the same vector. This keeps their relative layout the
            // same as that of the template and the To planes before the move.
            ElementTransformUtils.MoveElements(doc, idsToMove, copyTranslation);
        }
        transaction.Commit();
    }

    private static void ConfigureCopyScopeBox(Document doc, string copyDisplayName, int copyNumber, Element copyScopeBox, ReferencePlane xCopyFrom, ReferencePlane yCopyFrom)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ConfigureCopyScopeBox))}");
        ElementId scopeBoxId = copyScopeBox?.Id;
        using var transaction = new Transaction(doc, $"Master Project: Configure copy #{copyNumber}");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        // ClearDatumAssociations runs before the two associations below, so the new links are
        // added to a scope box that has already been cleared. With no scope box, both planes are
        // still renamed, for example MP From X - North Copy 2 for DisplayName North and copy 2.
        if (scopeBoxId != null)
            RdoScopeBoxManager.ClearDatumAssociations(doc, scopeBoxId);
        MasterProjectService.AssociateFromPlane(xCopyFrom, $"MP From X - {copyDisplayName}", scopeBoxId);
        MasterProjectService.AssociateFromPlane(yCopyFrom, $"MP From Y - {copyDisplayName}", scopeBoxId);
        transaction.Commit();
    }

    private static void SaveCopyOption(Document doc, MasterProjectContext ctx, Element copyScopeBox, string copyRule, ReferencePlane xCopyFrom, ReferencePlane yCopyFrom)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(SaveCopyOption))}");
        // Without a scope box there is nothing to attach the option to, so nothing is saved and no
        // error is raised.
        if (copyScopeBox == null)
            return;
        var scopeBoxOpt = new GarbeRen.Revit.Models.ScopeBoxOpt();
        scopeBoxOpt.ScopeBox = copyScopeBox;
        // A copy's condition pairs its own From planes with the project's To planes, the same To
        // pair the parent uses.
        var scopeBoxOptCond = new GarbeRen.Revit.Models.ScopeBoxOptCond(scopeBoxOpt, "");
        scopeBoxOptCond.Rule = copyRule;
        scopeBoxOptCond.FromPlane1 = xCopyFrom;
        scopeBoxOptCond.FromPlane2 = yCopyFrom;
        scopeBoxOptCond.ToPlane1 = ctx.ToPlaneX;
        scopeBoxOptCond.ToPlane2 = ctx.ToPlaneY;

        if (xCopyFrom != null && yCopyFrom != null)
        {
            // FromPlanesSet and ToPlanesSet become true only when both planes of a pair exist and
            // their lines intersect. When a pair is incomplete, the flags are left untouched.
            scopeBoxOptCond.xyzFrom = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(xCopyFrom), ProjectTools.GetLineFromRefPlane(yCopyFrom));
            scopeBoxOptCond.FromPlanesSet = scopeBoxOptCond.xyzFrom != null;
        }
        if (ctx.ToPlaneX != null && ctx.ToPlaneY != null)
        {
            scopeBoxOptCond.xyzTo = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ctx.ToPlaneX), ProjectTools.GetLineFromRefPlane(ctx.ToPlaneY));
            scopeBoxOptCond.ToPlanesSet = scopeBoxOptCond.xyzTo != null;
        }
        // Clear then Add leaves exactly one condition on the option.
        scopeBoxOpt.Conditions.Clear();
        scopeBoxOpt.Conditions.Add(scopeBoxOptCond);
        string empty = string.Empty;
        OptionTools.SaveScopeBoxOption(doc, scopeBoxOpt, ref empty);
        // SaveScopeBoxOption reports problems through the ref string rather than by throwing. A
        // non-empty message is turned into an exception, which CreateSingleCopy's catch then logs.
        if (!string.IsNullOrEmpty(empty))
            throw new InvalidOperationException($"Option data save failed for rule '{copyRule}': {empty}");
    }

    // ══════════════════════════════════════════════════════════════════════════
    //  SECTION 4B — Child options (the parent stays where it is, N children
    //  are copied next to it)
    // ══════════════════════════════════════════════════════════════════════════

    /// <summary>
    /// Add Child option, two-phase approach: first produces all child geometry
    /// + scope boxes at their final positions without touching the original
    /// geometry, then a second pass removes the original via
    /// <see cref="MasterProjectService.DeleteOriginalChildGeometry"/>.
    /// </summary>
    private static void CreateAllChildren(MasterProjectContext ctx)
    {
        // The loop makes every child before DeleteOriginalChildGeometry runs, because each child
        // is copied from CollectedElemIds and those must still exist. Phase 2 runs even when some
        // children failed and were rolled back, but is skipped when no child was completed, so
        // the originals are kept.
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CreateAllChildren))}");
        Document doc = ctx.Doc;

        // Parent scope box's own To-planes — preferred over the project-origin
        // planes when available
        (ReferencePlane xParentToPlane, ReferencePlane yParentToPlane) = MasterProjectService.ResolveParentToPlanes(ctx, doc);
        Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(CreateAllChildren))}: Parent To planes — X={xParentToPlane?.Id.Value.ToString() ?? "null"} Y={yParentToPlane?.Id.Value.ToString() ?? "null"}");

        // This is one step of ChildGapFeet along ChildDirection, as ToVector builds it.
        // CreateSingleChild multiplies it by the child number, so with a gap of 50, child 3 sits
        // 150 from the parent center.
        XYZ stepVector = ChildStackDirectionExtensions.ToVector(ctx.ChildDirection, ctx.ChildGapFeet);
        // A ChildCount of 0 gives -1, so no child is made. That also leaves TotalPlacementsCreated
        // at 0 and keeps the originals.
        var num = checked(ctx.ChildCount - 1);
        // Phase 1: produce all child geometry + scope boxes at their final
        // positions — the original geometry is never modified during this phase.
        for (var childIndex = 0; childIndex <= num; childIndex = checked(childIndex + 1))
            MasterProjectService.CreateSingleChild(ctx, doc, childIndex, stepVector, xParentToPlane, yParentToPlane);

        // Warning: surface potential overflow if N children won't fit in the
        // parent scope box along the step axis — no throw/abort, just a log note
        MasterProjectService.WarnIfChildrenExceedParent(ctx, doc);

        // Phase 2: only now delete the original geometry the children were copied from
        if (ctx.TotalPlacementsCreated > 0)
            MasterProjectService.DeleteOriginalChildGeometry(ctx, doc);
    }

    /// <summary>
    /// Finds the ReferencePlane elements associated with the parent (existing)
    /// scope box, falling back to the project origin's ToPlaneX/Y for any axis
    /// without one.
    /// </summary>
    private static (ReferencePlane, ReferencePlane) ResolveParentToPlanes(MasterProjectContext ctx, Document doc)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ResolveParentToPlanes))}");
        ReferencePlane xParentToPlane = null;
        ReferencePlane yParentToPlane = null;
        // Planes come from ExistingScopeBoxId, and an unset id yields an empty list. Unlike
        // CreateCopyFromPlanes, the first plane per axis wins here, and a plane PlaneAxis cannot
        // read (0) is ignored.
        foreach (var plane in MasterProjectService.GetScopeBoxReferencePlanes(doc, ctx.ExistingScopeBoxId))
        {
            var axis = MasterProjectService.PlaneAxis(plane);
            if (axis == 1 && xParentToPlane == null) xParentToPlane = plane;
            else if (axis == 2 && yParentToPlane == null) yParentToPlane = plane;
        }
        // Fall back to the project origin's planes only if the scope box itself
        // had no plane referencing on a given axis
        if (xParentToPlane == null)
            xParentToPlane = ctx.ToPlaneX;
        if (yParentToPlane == null)
            yParentToPlane = ctx.ToPlaneY;
        return (xParentToPlane, yParentToPlane);
    }

    private static List<ReferencePlane> GetScopeBoxReferencePlanes(Document doc, ElementId scopeBoxId)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(GetScopeBoxReferencePlanes))}");
        var result = new List<ReferencePlane>();
        if (scopeBoxId == null || scopeBoxId == ElementId.InvalidElementId)
            return result;

        // Only ReferencePlane elements are kept; any other element type returned for the scope box
        // is skipped.
        foreach (var planeElem in OptionTools.GetScopeBoxPlanes(doc, scopeBoxId))
        {
            if (planeElem is ReferencePlane plane)
                result.Add(plane);
        }
        return result;
    }

    /// <summary>
    /// Classifies a ReferencePlane as X (1) or Y (2) by its normal; 0 when the
    /// plane cannot be read.
    /// </summary>
    private static int PlaneAxis(ReferencePlane rp)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(PlaneAxis))}");
        int axis;
        try
        {
            XYZ normal = rp.GetPlane().Normal;
            // A normal mostly along X gives 1 and anything else gives 2, ties included. Examples:
            // (0,1,0) gives 2, (0.6,0.8,0) gives 2, and (0.8,0.6,0) gives 1.
            axis = Math.Abs(normal.X) > Math.Abs(normal.Y) ? 1 : 2;
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            // 0 marks an unreadable plane, and every caller leaves such a plane out of both the X
            // and the Y slot.
            axis = 0;
            ProjectData.ClearProjectError();
        }
        return axis;
    }

    /// <summary>
    /// Phase 1 for one child. Each child is an independent copy of the
    /// original parent geometry at its own step offset, with its own scope box
    /// and a pair of From planes copied from the parent To planes and
    /// associated to that child's scope box.
    /// </summary>
    private static void CreateSingleChild(MasterProjectContext ctx, Document doc, int childIndex, XYZ stepVector, ReferencePlane xParentToPlane, ReferencePlane yParentToPlane)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CreateSingleChild))}");
        var childNumber = checked(childIndex + 1);
        var rule = MasterProjectService.ResolveChildRule(ctx, childIndex, childNumber);
        var childDisplayName = $"{ctx.DisplayName} Child {childNumber}";
        // childOffset is the step times the child number: a step of (50, 0) gives (50, 0) for
        // child 1 and (150, 0) for child 3.
        var childOffset = new XYZ(stepVector.X * childNumber, stepVector.Y * childNumber, 0.0);

        Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(CreateSingleChild))}: Creating child {childNumber}/{ctx.ChildCount} — rule='{rule}' direction={ctx.ChildDirection.ToLabel()} offset=({childOffset.X:F0},{childOffset.Y:F0})");

        using var transactions = new TransactionGroup(doc, $"Master Project: Child {childNumber}");
        transactions.Start();
        try
        {
            // Geometry is copied from the original collected elements, which have not moved, so
            // the offset alone places each child.
            MasterProjectService.CopyChildGeometry(ctx, doc, childOffset, childNumber);

            (Element childScopeBox, ReferencePlane xChildFrom, ReferencePlane yChildFrom) = MasterProjectService.BuildChildScopeBoxAndPlanes(ctx, doc, childNumber, childOffset, xParentToPlane, yParentToPlane);

            MasterProjectService.ConfigureChildScopeBox(doc, childDisplayName, childNumber, childScopeBox, xChildFrom, yChildFrom);

            transactions.Assimilate();

            // As with copies, the option save follows Assimilate. A save failure leaves the
            // child's elements in place without option data and uncounted, while a failure before
            // Assimilate rolls the whole child back.
            MasterProjectService.SaveChildOption(doc, childScopeBox, rule, xChildFrom, yChildFrom, xParentToPlane, yParentToPlane);

            MasterProjectContext contextObj = ctx;
            MasterProjectContext masterProjectContext = contextObj;
            // Each successful child raises the counter that CreateAllChildren checks before
            // deleting the originals.
            contextObj.TotalPlacementsCreated = checked(masterProjectContext.TotalPlacementsCreated + 1);

            Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(CreateSingleChild))}: Child {childNumber} complete — rule='{rule}'");
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Exception ex2 = ex;
            if (!transactions.HasEnded())
                transactions.RollBack();
            Logger.LogWarning(ex2);
            ProjectData.ClearProjectError();
        }
    }

    private static string ResolveChildRule(MasterProjectContext ctx, int childIndex, int childNumber)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ResolveChildRule))}");
        // Follows the same fallback rule as ResolveCopyRule but with a _CHILD suffix. For example,
        // RuleCode Q1 with an empty or missing entry for child 2 gives Q1_CHILD2.
        if (childIndex < ctx.ChildRuleCodes.Count && !string.IsNullOrEmpty(ctx.ChildRuleCodes[childIndex]))
            return ctx.ChildRuleCodes[childIndex];
        return $"{ctx.RuleCode}_CHILD{childNumber}";
    }

    private static void CopyChildGeometry(MasterProjectContext ctx, Document doc, XYZ childOffset, int childNumber)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CopyChildGeometry))}");
        using var transaction = new Transaction(doc, $"Master Project: Copy child elements #{childNumber}");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        // The offset is measured from the originals, which stay in place until phase 2 deletes
        // them.
        ElementTransformUtils.CopyElements(doc, ctx.CollectedElemIds, childOffset);
        transaction.Commit();
    }

    private static (Element childScopeBox, ReferencePlane xChildFrom, ReferencePlane yChildFrom) BuildChildScopeBoxAndPlanes(MasterProjectContext ctx, Document doc, int childNumber, XYZ childOffset, ReferencePlane xParentToPlane, ReferencePlane yParentToPlane)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(BuildChildScopeBoxAndPlanes))}");
        // Center the new scope box on the parent scope box's center, offset by
        // the step vector.
        ElementId parentScopeBoxId = ctx.ExistingScopeBoxId;
        // Falls back to the template scope box when no parent scope box was chosen.
        if (parentScopeBoxId == null || parentScopeBoxId == ElementId.InvalidElementId)
            parentScopeBoxId = ctx.TemplateScopeBox.Id;
        Element parentScopeBox = doc.GetElement(parentScopeBoxId);
        BoundingBoxXYZ parentBox = parentScopeBox?.get_BoundingBox(null);
        // Example: a parent box from (0,0) to (200,100) has center (100,50); with childOffset
        // (150,0) the child target is (250,50). A missing bounding box makes the center (0,0), so
        // the target then equals the offset.
        var parentCtrX = parentBox != null ? (parentBox.Min.X + parentBox.Max.X) / 2.0 : 0.0;
        var parentCtrY = parentBox != null ? (parentBox.Min.Y + parentBox.Max.Y) / 2.0 : 0.0;
        var xChildTarget = parentCtrX + childOffset.X;
        var yChildTarget = parentCtrY + childOffset.Y;

        Element childScopeBox = null;
        (ReferencePlane xChildFrom, ReferencePlane yChildFrom) = (null, null);
        // A single transaction holds both helpers, which open none of their own and rely on this
        // transaction for their edits.
        using (var transaction = new Transaction(doc, $"Master Project: Create child scope box + planes #{childNumber}"))
        {
            MasterProjectService.SuppressWarnings(transaction);
            transaction.Start();
            childScopeBox = MasterProjectService.CopyChildScopeBox(ctx, doc, xChildTarget, yChildTarget);
            (xChildFrom, yChildFrom) = MasterProjectService.CopyChildFromPlanes(doc, xParentToPlane, yParentToPlane, childOffset);
            transaction.Commit();
        }
        return (childScopeBox, xChildFrom, yChildFrom);
    }

    private static Element CopyChildScopeBox(MasterProjectContext ctx, Document doc, double xChildTarget, double yChildTarget)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CopyChildScopeBox))}");
        Element childScopeBox = null;
        ElementId copiedScopeBoxId = null;
        // Expects a transaction already started by the caller, as BuildChildScopeBoxAndPlanes
        // provides.
        ICollection<ElementId> copyResult = ElementTransformUtils.CopyElements(doc,
            new List<ElementId> { ctx.TemplateScopeBox.Id },
            doc,
            Transform.Identity,
            null);
        if (copyResult != null)
        {
            foreach (ElementId id in copyResult)
            {
                Element copiedElem = doc.GetElement(id);
                if (copiedElem != null && copiedElem.Category != null && copiedElem.Category.Id.Value == -2006000L)
                {
                    copiedScopeBoxId = id;
                    childScopeBox = copiedElem;
                }
            }
        }
        if (copiedScopeBoxId != null)
        {
            // Move the copy from the template's center to the child target.
            BoundingBoxXYZ templateBox = ctx.TemplateScopeBox.get_BoundingBox(null);
            if (templateBox != null)
            {
                // The copy starts on the template, so it is shifted by the target minus the
                // template center. For example, a template center of (40,40) and a target of
                // (250,50) give a move of (210,10). If the template has no bounding box, the copy
                // stays on the template.
                var templateCtrX = (templateBox.Min.X + templateBox.Max.X) / 2.0;
                var templateCtrY = (templateBox.Min.Y + templateBox.Max.Y) / 2.0;
                ElementTransformUtils.MoveElements(doc, new List<ElementId> { copiedScopeBoxId },
                    new XYZ(xChildTarget - templateCtrX, yChildTarget - templateCtrY, 0.0));
            }
        }
        return childScopeBox;
    }

    private static (ReferencePlane, ReferencePlane) CopyChildFromPlanes(Document doc, ReferencePlane xParentToPlane, ReferencePlane yParentToPlane, XYZ childOffset)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CopyChildFromPlanes))}");
        // Duplicates whichever parent To planes exist, in place, and then moves every copied
        // reference plane by childOffset. The child's From planes thus keep the same offset from
        // the child geometry that the parent's To planes have from the originals.
        if (xParentToPlane == null && yParentToPlane == null)
            return (null, null);
        var toPlaneIds = new List<ElementId>();
        if (xParentToPlane != null) toPlaneIds.Add(xParentToPlane.Id);
        if (yParentToPlane != null) toPlaneIds.Add(yParentToPlane.Id);
        ICollection<ElementId> copyResult = ElementTransformUtils.CopyElements(doc,
            toPlaneIds, doc, Transform.Identity, null);
        if (copyResult == null)
            return (null, null);

        ReferencePlane xChildFrom = null;
        ReferencePlane yChildFrom = null;
        var movedIds = new List<ElementId>();
        foreach (ElementId id in copyResult)
        {
            var refPlane = doc.GetElement(id) as ReferencePlane;
            if (refPlane == null)
                continue;
            // Planes that PlaneAxis cannot classify are still moved but are not returned.
            movedIds.Add(id);
            int axis = MasterProjectService.PlaneAxis(refPlane);
            if (axis == 1) xChildFrom = refPlane;
            else if (axis == 2) yChildFrom = refPlane;
        }
        if (copyResult.Count > 0)
            ElementTransformUtils.MoveElements(doc, movedIds, childOffset);
        return (xChildFrom, yChildFrom);
    }

    private static void ConfigureChildScopeBox(Document doc, string childDisplayName, int childNumber, Element childScopeBox, ReferencePlane xChildFrom, ReferencePlane yChildFrom)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ConfigureChildScopeBox))}");
        ElementId scopeBoxId = childScopeBox?.Id;
        using var transaction = new Transaction(doc, $"Master Project: Configure child #{childNumber}");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        // Mirrors ConfigureCopyScopeBox but with child names, for example MP From X - North Child
        // 2 for DisplayName North.
        if (scopeBoxId != null)
            RdoScopeBoxManager.ClearDatumAssociations(doc, scopeBoxId);
        MasterProjectService.AssociateFromPlane(xChildFrom, $"MP From X - {childDisplayName}", scopeBoxId);
        MasterProjectService.AssociateFromPlane(yChildFrom, $"MP From Y - {childDisplayName}", scopeBoxId);
        transaction.Commit();
    }

    private static void AssociateFromPlane(ReferencePlane plane, string planeName, ElementId childScopeBoxId)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(AssociateFromPlane))}");
        // A null plane means there is nothing to do. Renaming and association are tried
        // separately, so a failed rename still lets the plane be associated, and without a scope
        // box id the plane is only renamed. Both callers run this inside an open transaction.
        if (plane == null)
            return;
        try { plane.Name = planeName; }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
        }
        if (childScopeBoxId != null)
        {
            try { RdoScopeBoxManager.AssociatePlaneToScopeBox(plane, childScopeBoxId); }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }
    }

    private static void SaveChildOption(Document doc, Element childScopeBox, string childRule, ReferencePlane xChildFrom, ReferencePlane yChildFrom, ReferencePlane xParentToPlane, ReferencePlane yParentToPlane)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(SaveChildOption))}");
        // Differs from SaveCopyOption only in its To planes. The child stores the parent's To
        // planes, which may be the parent scope box's own, so xyzTo is their intersection rather
        // than the project origin.
        if (childScopeBox == null)
            return;
        var scopeBoxOpt = new GarbeRen.Revit.Models.ScopeBoxOpt();
        scopeBoxOpt.ScopeBox = childScopeBox;
        var scopeBoxOptCond = new GarbeRen.Revit.Models.ScopeBoxOptCond(scopeBoxOpt, "");
        scopeBoxOptCond.Rule = childRule;
        scopeBoxOptCond.FromPlane1 = xChildFrom;
        scopeBoxOptCond.FromPlane2 = yChildFrom;
        scopeBoxOptCond.ToPlane1 = xParentToPlane;
        scopeBoxOptCond.ToPlane2 = yParentToPlane;

        if (xChildFrom != null && yChildFrom != null)
        {
            scopeBoxOptCond.xyzFrom = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(xChildFrom), ProjectTools.GetLineFromRefPlane(yChildFrom));
            scopeBoxOptCond.FromPlanesSet = scopeBoxOptCond.xyzFrom != null;
        }
        if (xParentToPlane != null && yParentToPlane != null)
        {
            scopeBoxOptCond.xyzTo = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(xParentToPlane), ProjectTools.GetLineFromRefPlane(yParentToPlane));
            scopeBoxOptCond.ToPlanesSet = scopeBoxOptCond.xyzTo != null;
        }
        scopeBoxOpt.Conditions.Clear();
        scopeBoxOpt.Conditions.Add(scopeBoxOptCond);
        string empty = string.Empty;
        OptionTools.SaveScopeBoxOption(doc, scopeBoxOpt, ref empty);
        // A non-empty message becomes an exception, which CreateSingleChild catches and logs.
        if (!string.IsNullOrEmpty(empty))
            throw new InvalidOperationException($"Option data save failed for rule '{childRule}': {empty}");
    }

    /// <summary>
    /// Warns when N*stepGap exceeds the parent scope box's own dimension along
    /// the step axis — children would extend beyond the parent's bounds. A
    /// warning only; placement still proceeds (no abort/throw).
    /// </summary>
    private static void WarnIfChildrenExceedParent(MasterProjectContext ctx, Document doc)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(WarnIfChildrenExceedParent))}");
        // Needs a real parent scope box with a bounding box; otherwise it returns without logging.
        if (ctx.ExistingScopeBoxId == null || ctx.ExistingScopeBoxId == ElementId.InvalidElementId)
            return;
        Element parentScopeBox = doc.GetElement(ctx.ExistingScopeBoxId);
        if (parentScopeBox == null)
            return;
        BoundingBoxXYZ box = parentScopeBox.get_BoundingBox(null);
        if (box == null)
            return;

        // Example: 3 children with a gap of 50 give a total step of 150. With a parent width of
        // 120 and direction Right the warning is logged, while a box 200 high would pass for Up or
        // Down.
        var totalStep = ctx.ChildCount * ctx.ChildGapFeet;
        var width = box.Max.X - box.Min.X;
        var height = box.Max.Y - box.Min.Y;
        // Right/Left steps are checked against the width, Up/Down against the height.
        var fits = true;
        if (ctx.ChildDirection == ChildStackDirection.Right || ctx.ChildDirection == ChildStackDirection.Left)
        {
            if (totalStep > width) fits = false;
        }
        else
        {
            if (totalStep > height) fits = false;
        }

        if (!fits)
            Logger.LogWarning($"{(nameof(MasterProjectService))}.{(nameof(WarnIfChildrenExceedParent))}: Children may extend beyond parent scope box. Consider resizing the parent scope box to fit all {ctx.ChildCount} children.");
    }

    /// <summary>
    /// Phase 2 — deletes the original geometry collected at the start, now that
    /// every child copy has been produced from it in phase 1.
    /// </summary>
    private static void DeleteOriginalChildGeometry(MasterProjectContext ctx, Document doc)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(DeleteOriginalChildGeometry))}");
        if (ctx.CollectedElemIds.Count == 0)
            return;
        using var transaction = new Transaction(doc, "Master Project: Delete original child geometry");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        try
        {
            doc.Delete(ctx.CollectedElemIds);
            transaction.Commit();
            // This is the point geometry actually left the document for the
            // child option path, same as MoveElementsToQuadrant does for plain
            // quadrants.
            ctx.MovedElementCount = ctx.CollectedElemIds.Count;
            Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(DeleteOriginalChildGeometry))}: Deleted {ctx.CollectedElemIds.Count} original elements (now only in child scope boxes)");
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Exception ex2 = ex;
            // A failed delete is rolled back and only logged, so the originals remain next to the
            // children and MovedElementCount keeps its earlier value.
            transaction.RollBack();
            Logger.LogWarning(ex2);
            ProjectData.ClearProjectError();
        }
    }

    // ══════════════════════════════════════════════════════════════════════════
    //  SECTION 5 — Operation 1: Disjoin walls at boundary
    // ══════════════════════════════════════════════════════════════════════════

    private static void DisjoinWallsAtBoundary(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(DisjoinWallsAtBoundary))}");
        Document doc = ctx.Doc;
        using var transaction = new Transaction(doc, "Master Project: Disjoin walls and unpin elements");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        try
        {
            // num1 counts disallowed wall ends and num2 counts unpinned elements; both only feed
            // the log message.
            var num1 = 0;
            var num2 = 0;
            foreach (var elemId in ctx.CollectedElemIds)
            {
                var elem = doc.GetElement(elemId);
                // Ids that no longer resolve to a live element are skipped.
                if (elem == null || !elem.IsValidObject)
                    continue;

                // Every collected element is unpinned, not only walls, before
                // MoveElementsToQuadrant moves the same ids.
                if (elem.Pinned)
                {
                    elem.Pinned = false;
                    num2 = checked(num2 + 1);
                }

                // Only walls with a curve location reach the join check; every other element stops
                // after the unpin.
                if (!(elem is Wall wall))
                    continue;
                if (!(wall.Location is LocationCurve loc))
                    continue;

                num1 = checked(num1 + DisjoinWallEnds(wall, loc, doc, ctx.CollectedElemIds, elemId));
            }
            transaction.Commit();
            Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(DisjoinWallsAtBoundary))}: " +
                           $"Disjoined {num1} wall ends, unpinned {num2} elements");
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Exception ex2 = ex;
            // Any exception undoes all unpins and disjoins together but is only logged, so
            // ExecutePlacement still goes on to the move.
            transaction.RollBack();
            Logger.LogWarning($"{(nameof(MasterProjectService))}.{(nameof(DisjoinWallsAtBoundary))}: {ex2.Message}");
            ProjectData.ClearProjectError();
        }
    }

    private static int DisjoinWallEnds(Wall wall, LocationCurve loc, Document doc, List<ElementId> collectedIds, ElementId wallId)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(DisjoinWallEnds))}");
        var num = 0;
        // The do-while visits end 0 and then end 1 of the wall's location curve.
        var end = 0;
        do
        {
            try
            {
                XYZ endPoint = loc.Curve.GetEndPoint(end);
                // An end is disallowed only when no other collected wall has an endpoint there;
                // such an end is taken as lying on the boundary.
                if (!SharesEndpointWithInsideWall(doc, collectedIds, wallId, endPoint))
                {
                    WallUtils.DisallowWallJoinAtEnd(wall, end);
                    num = checked(num + 1);
                }
            }
            catch (Exception ex)
            {
                // A failure on one end is logged at debug level, and the other end is still tried.
                ProjectData.SetProjectError(ex);
                Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(DisjoinWallEnds))}: Could not disjoin wall {wallId.Value} end {end} — {ex.Message}");
                ProjectData.ClearProjectError();
            }
            end = checked(end + 1);
        }
        while (end <= 1);
        // The result is the number of ends disallowed for this wall, from 0 to 2.
        return num;
    }

    // Check whether another collected wall's endpoint shares this
    // endpoint (within a small tolerance) — if so it's an inner-to-inner
    // connection and should NOT be disjoined; only true boundary ends should be.
    private static bool SharesEndpointWithInsideWall(Document doc, List<ElementId> collectedIds, ElementId selfId, XYZ endPt)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(SharesEndpointWithInsideWall))}");
        foreach (var otherId in collectedIds)
        {
            if (otherId == selfId) continue;
            if (!(doc.GetElement(otherId) is Wall otherWall))
                continue;
            if (!(otherWall.Location is LocationCurve otherLoc))
                continue;
            XYZ otherEnd0 = otherLoc.Curve.GetEndPoint(0);
            XYZ otherEnd1 = otherLoc.Curve.GetEndPoint(1);
            // The tolerance is 0.01 in the document's internal length units. For example, an end
            // at (10,0) and another wall's end at (10,0.005) are 0.005 apart and count as shared.
            // Only wall endpoints are compared, so a wall meeting the middle of another collected
            // wall does not count as shared here.
            if (endPt.DistanceTo(otherEnd0) < 0.01 || endPt.DistanceTo(otherEnd1) < 0.01)
                return true;
        }
        return false;
    }

    // ══════════════════════════════════════════════════════════════════════════
    //  SECTION 6 — Operation 2: Copy scope box template + move scope box
    // ══════════════════════════════════════════════════════════════════════════

    private static void MoveElementsToQuadrant(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(MoveElementsToQuadrant))}");
        Document doc = ctx.Doc;
        using var transaction = new Transaction(doc, "Master Project: Move elements to quadrant");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        try
        {
            // All collected elements move by one shared translation in one call, which keeps their
            // relative positions.
            ElementTransformUtils.MoveElements(doc, ctx.CollectedElemIds, ctx.Translation);
            TransactionStatus status = transaction.Commit();
            // A commit that ends in any status other than Committed is treated as a failure and
            // thrown.
            if (status != TransactionStatus.Committed)
                throw new InvalidOperationException($"Move transaction did not commit (status={status}).");
            ctx.MovedElementCount = ctx.CollectedElemIds.Count;
            Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(MoveElementsToQuadrant))}: " +
                           $"Moved {ctx.MovedElementCount} elements with translation ({ctx.Translation.X:F2},{ctx.Translation.Y:F2})");
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Exception ex2 = ex;
            transaction.RollBack();
            // The rethrow after rollback lets ExecutePlacement roll back the whole group and
            // report "Placement failed".
            throw;
        }
    }

    private static void CopyScopeBoxTemplate(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CopyScopeBoxTemplate))}");
        Document doc = ctx.Doc;
        using var transaction = new Transaction(doc, "Master Project: Copy scope box template");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();
        var templateIds = new List<ElementId> { ctx.TemplateScopeBox.Id };
        ICollection<ElementId> copyResult = ElementTransformUtils.CopyElements(
            doc, templateIds, doc, Transform.Identity, null);
        transaction.Commit();

        if (copyResult != null)
        {
            foreach (ElementId id in copyResult)
            {
                Element copiedElem = doc.GetElement(id);
                if (copiedElem == null)
                    continue;
                // Uses the same category filter as the copy and child paths. The match becomes
                // NewScopeBoxId and NewScopeBox, which the positioning, configuring and saving
                // steps read. No match leaves both as they were, and with no scope box those steps
                // skip it.
                if (copiedElem.Category != null && copiedElem.Category.Id.Value == -2006000L)
                {
                    ctx.NewScopeBoxId = id;
                    ctx.NewScopeBox = copiedElem;
                }
            }
        }
        Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(CopyScopeBoxTemplate))}: " +
                       $"New scope box Id={(ctx.NewScopeBoxId != null ? ctx.NewScopeBoxId.Value.ToString() : "null")}");
    }

    private static void CreateFromPlanes(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(CreateFromPlanes))}");
        Document doc = ctx.Doc;
        using var transaction = new Transaction(doc, "Master Project: Create From reference planes");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();

        // The To planes are copied in place, so the From planes start on the project origin until
        // PositionScopeBoxAndPlanes moves them to the target.
        var toPlaneIds = new List<ElementId>
        {
            ctx.ToPlaneX.Id,
            ctx.ToPlaneY.Id
        };

        ICollection<ElementId> copyResult = ElementTransformUtils.CopyElements(
            doc, toPlaneIds, doc, Transform.Identity, null);
        transaction.Commit();

        if (copyResult != null)
        {
            foreach (ElementId id in copyResult)
            {
                var refPlane = doc.GetElement(id) as ReferencePlane;
                if (refPlane == null)
                    continue;
                try
                {
                    // Classification matches PlaneAxis, but here a later plane overwrites an
                    // earlier one on the same axis. An unreadable plane is logged at info level
                    // and left out.
                    XYZ normal = refPlane.GetPlane().Normal;
                    if (Math.Abs(normal.X) > Math.Abs(normal.Y))
                        ctx.FromPlaneX = refPlane;
                    else
                        ctx.FromPlaneY = refPlane;
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(CreateFromPlanes))}: Could not classify plane Id={id.Value} — {ex.Message}");
                    ProjectData.ClearProjectError();
                }
            }
        }
        Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(CreateFromPlanes))}: " +
                       $"FromPlaneX={(ctx.FromPlaneX != null ? ctx.FromPlaneX.Id.Value.ToString() : "null")} " +
                       $"FromPlaneY={(ctx.FromPlaneY != null ? ctx.FromPlaneY.Id.Value.ToString() : "null")}");
    }

    // ══════════════════════════════════════════════════════════════════════════
    //  SECTION 7 — Operation 4: Position copies (scope box + planes)
    // ══════════════════════════════════════════════════════════════════════════

    private static void PositionScopeBoxAndPlanes(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(PositionScopeBoxAndPlanes))}");
        Document doc = ctx.Doc;
        using var transaction = new Transaction(doc, "Master Project: Move scope box and planes to quadrant");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();

        // Move scope box copy by same translation as collected elements
        if (ctx.NewScopeBoxId != null)
            ElementTransformUtils.MoveElements(doc,
                new List<ElementId> { ctx.NewScopeBoxId }, ctx.Translation);

        // Move FromPlaneX and FromPlaneY copies
        var planesToMove = new List<ElementId>();
        // The planes get the same Translation as the elements, so their intersection moves from
        // the To origin to the To origin plus the translation. That is exactly the target point
        // computed in ComputeTranslation.
        if (ctx.FromPlaneX != null) planesToMove.Add(ctx.FromPlaneX.Id);
        if (ctx.FromPlaneY != null) planesToMove.Add(ctx.FromPlaneY.Id);

        if (planesToMove.Count > 0)
            ElementTransformUtils.MoveElements(doc, planesToMove, ctx.Translation);

        transaction.Commit();
    }

    // ══════════════════════════════════════════════════════════════════════════
    //  SECTION 8 — Operation 5: Configure scope box and From planes
    // ══════════════════════════════════════════════════════════════════════════

    private static void ConfigureScopeBoxAndPlanes(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(ConfigureScopeBoxAndPlanes))}");
        Document doc = ctx.Doc;
        // DisplayName becomes the label, so a quadrant named North gives planes named MP From X -
        // North and MP From Y - North.
        var quadrantLabel = ctx.DisplayName;

        using var transaction = new Transaction(doc, "Master Project: Configure scope box and planes");
        MasterProjectService.SuppressWarnings(transaction);
        transaction.Start();

        // Clear any associated datum planes on the copy scope box
        if (ctx.NewScopeBoxId != null)
            RdoScopeBoxManager.ClearDatumAssociations(doc, ctx.NewScopeBoxId);

        // Each rename and each association is wrapped on its own. A single failure is logged at
        // info level, and the remaining steps still run inside the same transaction.
        if (ctx.FromPlaneX != null)
        {
            try
            {
                ctx.FromPlaneX.Name = $"MP From X - {quadrantLabel}";
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(ConfigureScopeBoxAndPlanes))}: Could not rename FromPlaneX — {ex.Message}");
                ProjectData.ClearProjectError();
            }
        }

        if (ctx.FromPlaneY != null)
        {
            try
            {
                ctx.FromPlaneY.Name = $"MP From Y - {quadrantLabel}";
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(ConfigureScopeBoxAndPlanes))}: Could not rename FromPlaneY — {ex.Message}");
                ProjectData.ClearProjectError();
            }
        }

        if (ctx.FromPlaneX != null && ctx.NewScopeBoxId != null)
        {
            try
            {
                RdoScopeBoxManager.AssociatePlaneToScopeBox(ctx.FromPlaneX, ctx.NewScopeBoxId);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(ConfigureScopeBoxAndPlanes))}: Could not associate FromPlaneX to scope box — planes may not intersect. This is non-fatal.");
                ProjectData.ClearProjectError();
            }
        }

        if (ctx.FromPlaneY != null && ctx.NewScopeBoxId != null)
        {
            try
            {
                RdoScopeBoxManager.AssociatePlaneToScopeBox(ctx.FromPlaneY, ctx.NewScopeBoxId);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(ConfigureScopeBoxAndPlanes))}: Could not associate FromPlaneY to scope box — planes may not intersect. This is non-fatal.");
                ProjectData.ClearProjectError();
            }
        }

        transaction.Commit();
    }

    private static void SaveScopeBoxOptionData(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(SaveScopeBoxOptionData))}");
        // With no scope box nothing is saved, and ErrorMessage stays as it was.
        if (ctx.NewScopeBox == null)
            return;

        var scopeBoxOpt = new GarbeRen.Revit.Models.ScopeBoxOpt();
        scopeBoxOpt.ScopeBox = ctx.NewScopeBox;
        var scopeBoxOptCond = new GarbeRen.Revit.Models.ScopeBoxOptCond(scopeBoxOpt, "");
        // For the parent, the From planes are the ones placed at the target and the To planes are
        // the project origin pair. When both pairs intersect, xyzFrom minus xyzTo in XY equals
        // ctx.Translation, including in add-to-existing mode.
        scopeBoxOptCond.Rule = ctx.RuleCode;
        scopeBoxOptCond.FromPlane1 = ctx.FromPlaneX;
        scopeBoxOptCond.FromPlane2 = ctx.FromPlaneY;
        scopeBoxOptCond.ToPlane1 = ctx.ToPlaneX;
        scopeBoxOptCond.ToPlane2 = ctx.ToPlaneY;
        if (ctx.FromPlaneX != null && ctx.FromPlaneY != null)
        {
            scopeBoxOptCond.xyzFrom = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ctx.FromPlaneX), ProjectTools.GetLineFromRefPlane(ctx.FromPlaneY));
            scopeBoxOptCond.FromPlanesSet = scopeBoxOptCond.xyzFrom != null;
        }
        if (ctx.ToPlaneX != null && ctx.ToPlaneY != null)
        {
            scopeBoxOptCond.xyzTo = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ctx.ToPlaneX), ProjectTools.GetLineFromRefPlane(ctx.ToPlaneY));
            scopeBoxOptCond.ToPlanesSet = scopeBoxOptCond.xyzTo != null;
        }
        scopeBoxOpt.Conditions.Clear();
        scopeBoxOpt.Conditions.Add(scopeBoxOptCond);
        string empty = string.Empty;
        OptionTools.SaveScopeBoxOption(ctx.Doc, scopeBoxOpt, ref empty);

        // Unlike the copy and child saves, this does not throw. It records the message in
        // ErrorMessage, which turns ExecutePlacement's result false while the placed elements
        // remain.
        if (!string.IsNullOrEmpty(empty))
        {
            ctx.ErrorMessage = $"Scope box and elements created, but option data save failed: {empty}";
            Logger.LogWarning($"{(nameof(MasterProjectService))}.{(nameof(SaveScopeBoxOptionData))}: {ctx.ErrorMessage}");
        }
        else
        {
            Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(SaveScopeBoxOptionData))}: " +
                           $"Saved ScopeBoxOption Rule='{ctx.RuleCode}' on scope box Id={ctx.NewScopeBox.Id.Value}");
        }
    }

    // ══════════════════════════════════════════════════════════════════════════
    //  SECTION 9 — Operation 6: Save village grid data
    // ══════════════════════════════════════════════════════════════════════════

    private static void SaveVillageGridData(MasterProjectContext ctx)
    {
        Logger.LogDebug($"{(nameof(MasterProjectService))}.{(nameof(SaveVillageGridData))}");

        // Child placements don't occupy a grid quadrant — skip village grid
        // persistence entirely so a child never inflates a quadrant's summary count.
        if (ctx.TargetQuadrant == null || ctx.Mode == MasterProjectPlacementMode.AddChildOption)
            return;

        Document doc = ctx.Doc;
        var rule = ctx.RuleCode;
        var scopeBoxId = ctx.NewScopeBoxId;

        using var transaction = new Transaction(doc, "Master Project: Update village grid data");
        // No failure preprocessor is installed on this transaction. Any exception rolls back the
        // grid update alone and is logged, leaving the placed elements untouched.
        transaction.Start();
        try
        {
            List<VillageQuadrant> allQuadrants = VillageGridManager.LoadQuadrants(doc);

            // Quadrants are matched by Position. When a match is found, the loaded instance is
            // updated, not ctx.TargetQuadrant; when none exists, the context's quadrant is
            // appended and saved.
            int existingIdx = allQuadrants.FindIndex(q => q.Position == ctx.TargetQuadrant.Position);
            VillageQuadrant quadrant;
            if (existingIdx >= 0)
            {
                quadrant = allQuadrants[existingIdx];
            }
            else
            {
                quadrant = ctx.TargetQuadrant;
                allQuadrants.Add(quadrant);
            }

            // The first placement in a quadrant fixes its stack direction, and later placements do
            // not change it.
            if (quadrant.Placements.Count == 0)
                quadrant.StackDirection = ctx.StackDirection;

            // Base placement — the target position computed in ComputeTranslation
            double placementBaseX = ctx.PlacementBaseX;
            double placementBaseY = ctx.PlacementBaseY;

            // Index is the position in the list. For example, a quadrant that already holds 2
            // placements gets the base at Index 2 and, with CopyCount 2, copies at Index 3 and 4.
            var num1 = quadrant.Placements.Count;
            var basePlacement = new QuadrantPlacement();
            basePlacement.RuleCode = rule;
            basePlacement.DisplayName = ctx.DisplayName;
            basePlacement.CenterX = placementBaseX;
            basePlacement.CenterY = placementBaseY;
            // An add-to-existing placement records the reused scope box id here, and a missing id
            // is stored as InvalidElementId.
            basePlacement.ScopeBoxId = scopeBoxId ?? ElementId.InvalidElementId;
            basePlacement.Index = num1;
            quadrant.Placements.Add(basePlacement);

            // Copy entries are written from CopyCount in NewQuadrant mode only, not from which
            // copies CreateSingleCopy actually created, and the fallback rule format must match
            // ResolveCopyRule.
            var num2 = ctx.Mode == MasterProjectPlacementMode.NewQuadrant ? checked(ctx.CopyCount - 1) : -1;
            for (var i = 0; i <= num2; i = checked(i + 1))
            {
                var copyNumber = checked(i + 1);
                var copyPlacement = new QuadrantPlacement();

                if (i < ctx.CopyRuleCodes.Count && !string.IsNullOrEmpty(ctx.CopyRuleCodes[i]))
                    copyPlacement.RuleCode = ctx.CopyRuleCodes[i];
                else
                    copyPlacement.RuleCode = $"{ctx.RuleCode}_COPY{copyNumber}";

                copyPlacement.DisplayName = $"{ctx.DisplayName} Copy {copyNumber}";

                // Shift copy center along the stack direction
                XYZ copyOffset = ChildStackDirectionExtensions.ToVector(ctx.StackDirection, copyNumber * ctx.CopyGapFeet);
                // Copy centers repeat CreateSingleCopy's step. For example, copy 2 with a gap of
                // 110 is the base center plus the ToVector offset for a distance of 220 along
                // StackDirection.
                copyPlacement.CenterX = placementBaseX + copyOffset.X;
                copyPlacement.CenterY = placementBaseY + copyOffset.Y;
                copyPlacement.Index = quadrant.Placements.Count;
                quadrant.Placements.Add(copyPlacement);
            }

            // All quadrants, not only the updated one, are written back in one SaveQuadrants call
            // inside the transaction committed next.
            VillageGridManager.SaveQuadrants(doc, allQuadrants);
            transaction.Commit();

            Logger.LogInfo($"{(nameof(MasterProjectService))}.{(nameof(SaveVillageGridData))}: " +
                           $"Quadrant {ctx.TargetQuadrant.Position.ToLabel()} — {ctx.TotalPlacementsCreated} placement(s) saved");
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Exception ex2 = ex;
            transaction.RollBack();
            Logger.LogWarning($"{(nameof(MasterProjectService))}.{(nameof(SaveVillageGridData))}: {ex2.Message}");
            ProjectData.ClearProjectError();
        }
    }
}
