using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Service for the Master Project Wizard.
    /// Handles creating scope boxes + planes, configuring options,
    /// and persisting everything through to the garberen.xml save path.
    /// </summary>
    internal static class MasterProjectService
    {
        #region Failure Suppression

        /// <summary>
        /// Attach the Master Project failure preprocessor to a transaction so
        /// warnings raised during Master Project operations are handled silently.
        /// </summary>
        private static void SuppressWarnings(Transaction tr)
        {
            // Every transaction in this class calls this before Start, so warnings raised while it
            // is open go to the Master Project preprocessor.
            FailureHandlingOptions failOpt = tr.GetFailureHandlingOptions();
            failOpt.SetFailuresPreprocessor(new MasterProjectFailurePreprocessor());
            tr.SetFailureHandlingOptions(failOpt);
        }

        #endregion

        /// <summary>
        /// Orchestrate the placement. Supports repeatable placement within
        /// and across quadrants.
        ///
        /// Steps:
        ///   1. Validate inputs
        ///   2. Compute translation vector
        ///   3. Find any scope box template in the document
        ///   4. Execute placement (disjoin walls, unpin, move elements,
        ///      copy scope box, create From planes)
        ///   5. Save ScopeBoxOption data
        ///   6. Save village grid quadrant data
        /// </summary>
        internal static bool PlaceQuadrant(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(PlaceQuadrant)}");

            if (!ValidateInputs(ctx)) return false;

            // Only AddChildOption skips the translation; both new-box placement and
            // add-to-existing compute it.
            if (ctx.Mode != MasterProjectPlacementMode.AddChildOption)
            {
                ComputeTranslation(ctx);
            }
            else
            {
                // AddChildOption: compute copy positioning from existing scope box bounding box
                ctx.SourceBoundingBox = RdoScopeBoxManager.ComputeUnionBoundingBox(ctx.Doc, ctx.CollectedElemIds);
                // Translation stays zero because ExecutePlacement skips the move block in this
                // mode. Each child is placed only by its own step offset in CreateAllChildren, so
                // the zero here is never applied to geometry.
                ctx.Translation = new XYZ(0, 0, 0); // children are positioned by their own offsets in CreateAllChildren
            }

            // This must run after SourceBoundingBox is filled, by ComputeTranslation or by the
            // AddChildOption branch, because the template lookup is passed that box.
            if (!ValidateScopeBoxTemplate(ctx)) return false;

            // 3. Ensure OptSels exist for all planned rules (copy, child, option BEFORE placing geometry)
            EnsureOptSelsExist(ctx);

            bool success = ExecutePlacement(ctx);
            return success;
        }

        /// <summary>
        /// Ensure OptSel entries exist in garberen.xml for every rule code
        /// that the wizard is about to apply. Creates OptSels that don't exist
        /// yet, placed in a "Master Project" OptGroup.
        /// </summary>
        private static void EnsureOptSelsExist(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(EnsureOptSelsExist)}");

            try
            {
                string lspecFile = GarbeRenDefaults.GetGarbeRenXML(ctx.Doc);
                // A missing file skips OptSel creation but does not stop the placement.
                if (string.IsNullOrEmpty(lspecFile) || !System.IO.File.Exists(lspecFile))
                {
                    Logger.LogWarning($"{nameof(MasterProjectService)}.{nameof(EnsureOptSelsExist)}: garberen.xml not found — cannot create OptSels");
                    return;
                }

                // Collect all rule codes we'll be applying
                List<string> allRuleCodes = CollectAllRuleCodes(ctx);

                // Load existing OptSels
                var existingOptSels = GetExistingOptSelCodes(lspecFile);

                // Filter to only codes that don't exist yet
                var missingCodes = allRuleCodes
                    .Where(c => !existingOptSels.Contains(c))
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .ToList();

                if (missingCodes.Count == 0)
                {
                    Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(EnsureOptSelsExist)}: All rule codes already exist in garberen.xml");
                    return;
                }

                // Get or create the "Master Project" OptGroup
                var masterGroup = GetOrCreateMasterProjectOptGroup(lspecFile);

                // Create missing OptSels
                foreach (var code in missingCodes)
                {
                    // The rule code is passed as both of the first two constructor arguments.
                    var optSel = new GarbeRen.Common.Models.OptSel(code, code, false);
                    optSel.OptGroup = masterGroup;
                    GarbeRenXml.AddOptSel(lspecFile, optSel);
                    Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(EnsureOptSelsExist)}: Created OptSel '{code}' in group '{masterGroup.Name}'");
                }
            }
            catch (Exception ex)
            {
                // Non-fatal — OptSel creation is "nice to have"
                Logger.LogWarning($"{nameof(MasterProjectService)}.{nameof(EnsureOptSelsExist)}: {ex.Message}");
            }
        }

        /// <summary>
        /// Collect every rule code the wizard is going to apply —
        /// primary rule + all copy rules + all child rules.
        /// </summary>
        private static List<string> CollectAllRuleCodes(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CollectAllRuleCodes)}");

            var codes = new List<string>();
            // RuleCode has already been checked as non-empty by ValidateInputs, so it is added
            // without a check. Empty copy and child codes are skipped, because their rules are
            // generated later.
            codes.Add(ctx.RuleCode);

            foreach (string copyRule in ctx.CopyRuleCodes)
            {
                if (!string.IsNullOrEmpty(copyRule))
                    codes.Add(copyRule);
            }

            foreach (string childRule in ctx.ChildRuleCodes)
            {
                if (!string.IsNullOrEmpty(childRule))
                    codes.Add(childRule);
            }

            return codes;
        }

        /// <summary>
        /// Load the set of OptSel codes that already exist in garberen.xml.
        /// </summary>
        private static HashSet<string> GetExistingOptSelCodes(string lspecFile)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(GetExistingOptSelCodes)}");

            var optSels = GarbeRenXml.GetOptSels(lspecFile, includeMissingOptGroups: true);
            var codes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            // A null result is treated as no existing codes, so every code is treated as missing.
            if (optSels != null)
            {
                foreach (var os in optSels)
                {
                    if (!string.IsNullOrEmpty(os.Code))
                        codes.Add(os.Code);
                }
            }

            return codes;
        }

        /// <summary>
        /// Find or create the "Master Project" OptGroup for wizard-generated OptSels.
        /// </summary>
        private static OptGroup GetOrCreateMasterProjectOptGroup(string lspecFile)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(GetOrCreateMasterProjectOptGroup)}");

            var optGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, includeMissingOptGroups: true);
            string groupName = "Master Project";

            OptGroup masterGroup = null;
            if (optGroups != null)
                masterGroup = optGroups.FirstOrDefault(og => string.Compare(og.Name, groupName, StringComparison.Ordinal) == 0);

            if (masterGroup is null)
            {
                masterGroup = new OptGroup(false);
                masterGroup.Name = groupName;
                GarbeRenXml.AddOptGroup(lspecFile, masterGroup);
                Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(GetOrCreateMasterProjectOptGroup)}: Created OptGroup '{groupName}'");
            }

            return masterGroup;
        }

        #region Validation

        private static bool ValidateInputs(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ValidateInputs)}");

            if (ctx.Doc is null)
            {
                ctx.ErrorMessage = "No active document.";
                return false;
            }

            // Every mode needs elements, because even AddChildOption copies the collected elements
            // into each child.
            if (ctx.CollectedElemIds is null || ctx.CollectedElemIds.Count == 0)
            {
                ctx.ErrorMessage = "No elements collected inside the boundary polygon.";
                return false;
            }

            // Target quadrant is required for normal placement (not for AddChildOption)
            if (ctx.Mode != MasterProjectPlacementMode.AddChildOption && ctx.TargetQuadrant is null)
            {
                ctx.ErrorMessage = "No target quadrant selected.";
                return false;
            }

            if (string.IsNullOrEmpty(ctx.RuleCode))
            {
                ctx.ErrorMessage = "No option rule code specified.";
                return false;
            }

            // To planes define the common content origin that every quadrant aligns to.
            if (ctx.ToPlaneX is null || ctx.ToPlaneY is null)
            {
                ctx.ErrorMessage = "To reference planes (common content origin) are not set. " +
                                   "Please set up two intersecting reference planes as the project origin.";
                return false;
            }

            // When reusing an existing scope box, derive From planes from its
            // associated reference planes so no plane drawing is required.
            if (ctx.Mode == MasterProjectPlacementMode.AddToExistingScopeBox &&
                !ResolveExistingScopeBoxPlanes(ctx))
            {
                ctx.ErrorMessage = "The selected scope box has no associated reference planes to align to. " +
                                   "Add-to-existing reuses the scope box's own planes; please pick a scope box that has reference planes.";
                return false;
            }

            return true;
        }

        /// <summary>
        /// For <see cref="MasterProjectPlacementMode.AddToExistingScopeBox"/>, read the
        /// X / Y planes already associated with the chosen scope box and adopt them as
        /// the From planes, classified by surface normal. The first plane found for
        /// each axis wins.
        /// </summary>
        private static bool ResolveExistingScopeBoxPlanes(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ResolveExistingScopeBoxPlanes)}");

            // With no box chosen there are no planes to adopt, so validation fails.
            if (ctx.ExistingScopeBoxId is null ||
                ctx.ExistingScopeBoxId == ElementId.InvalidElementId)
                return false;

            var planes = OptionTools.GetScopeBoxPlanes(ctx.Doc, ctx.ExistingScopeBoxId);
            if (planes is not null)
            {
                foreach (var planeElem in planes)
                    AdoptScopeBoxPlaneAsFromPlane(ctx, planeElem);
            }

            Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(ResolveExistingScopeBoxPlanes)}: " +
                           $"FromPlaneX={ctx.FromPlaneX?.Id.Value.ToString() ?? "null"} " +
                           $"FromPlaneY={ctx.FromPlaneY?.Id.Value.ToString() ?? "null"}");

            // Both From axes must resolve — the downstream From-plane plumbing
            // expects an X plane and a Y plane.
            return ctx.FromPlaneX is not null && ctx.FromPlaneY is not null;
        }

        /// <summary>
        /// Classify a scope-box-associated reference plane as an X- or Y-axis From
        /// plane by its surface normal, and adopt it into the corresponding slot if
        /// that slot is still empty.
        /// </summary>
        private static void AdoptScopeBoxPlaneAsFromPlane(MasterProjectContext ctx, Element planeElem)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(AdoptScopeBoxPlaneAsFromPlane)}");

            // Non-reference-plane elements associated with the box are ignored.
            if (!(planeElem is ReferencePlane rp))
                return;

            try
            {
                Plane pl = rp.GetPlane();
                XYZ normal = pl.Normal;

                // Plane whose surface normal is mostly along X is an X-direction plane
                if (Math.Abs(normal.X) > Math.Abs(normal.Y))
                {
                    // Only empty slots are filled, so the first plane found for each axis is kept.
                    if (ctx.FromPlaneX is null)
                        ctx.FromPlaneX = rp;
                }
                else
                {
                    if (ctx.FromPlaneY is null)
                        ctx.FromPlaneY = rp;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(MasterProjectService)}.{nameof(AdoptScopeBoxPlaneAsFromPlane)}: " +
                                  $"Could not classify plane Id={rp.Id.Value} — {ex.Message}");
            }
        }

        /// <summary>
        /// Compute the translation vector using the centre of the target quadrant.
        /// The To planes intersection defines the common content origin (0,0).
        /// The target quadrant's "To XYZ" is stored as a vector from that origin.
        /// </summary>
        private static void ComputeTranslation(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ComputeTranslation)}");

            // Compute the union bounding box of all collected elements
            ctx.SourceBoundingBox = RdoScopeBoxManager.ComputeUnionBoundingBox(ctx.Doc, ctx.CollectedElemIds);

            // To planes define the common content origin (e.g. project origin)
            XYZ? toOrigin = ProjectTools.GetIntersect(
                ProjectTools.GetLineFromRefPlane(ctx.ToPlaneX!),
                ProjectTools.GetLineFromRefPlane(ctx.ToPlaneY!));
            // Parallel To planes have no intersection, so the world origin is used as the content
            // origin instead.
            if (toOrigin is null)
            {
                Logger.LogWarning($"{nameof(MasterProjectService)}.{nameof(ComputeTranslation)}: To planes do not intersect — using (0,0,0)");
                toOrigin = XYZ.Zero;
            }

            double xTarget, yTarget;

            if (ctx.Mode == MasterProjectPlacementMode.AddToExistingScopeBox)
            {
                // Reuse the chosen scope box's own From planes: the boxes already
                // occupy their quadrant cells, so the placement seed is the box's
                // planes intersection rather than the quadrant centre/spacing.
                XYZ? fromOrigin = ProjectTools.GetIntersect(
                    ProjectTools.GetLineFromRefPlane(ctx.FromPlaneX!),
                    ProjectTools.GetLineFromRefPlane(ctx.FromPlaneY!));
                // If the box planes are parallel, the target falls back to the To origin. That
                // makes the translation (0,0) and leaves the elements where they are.
                if (fromOrigin is null)
                {
                    Logger.LogWarning($"{nameof(MasterProjectService)}.{nameof(ComputeTranslation)}: Existing scope box planes do not intersect — using To origin");
                    fromOrigin = toOrigin;
                }

                xTarget = fromOrigin.X;
                yTarget = fromOrigin.Y;

                // The box already claims its quadrant — keep the village-grid
                // bookkeeping pointing at it without drawing any new box.
                ctx.TargetQuadrant.CenterX = xTarget;
                ctx.TargetQuadrant.CenterY = yTarget;
            }
            else
            {
                double cx = ctx.TargetQuadrant.CenterX;
                double cy = ctx.TargetQuadrant.CenterY;
                xTarget = cx;
                yTarget = cy;

                if (ctx.TargetQuadrant.Placements is not null && ctx.TargetQuadrant.Placements.Count > 0)
                {
                    // A gap of zero or less falls back to 110 ft. Example: existing placements at
                    // CenterX 100 and 210, stacking Right, gap 110 gives xTarget = 210 + 110 =
                    // 320, and yTarget stays at the quadrant centre.
                    double gap = ctx.CopyGapFeet > 0 ? ctx.CopyGapFeet : 110.0;

                    switch (ctx.TargetQuadrant.StackDirection)
                    {
                        case ChildStackDirection.Right:
                            xTarget = ctx.TargetQuadrant.Placements.Max(p => p.CenterX) + gap;
                            yTarget = cy;
                            break;
                        case ChildStackDirection.Left:
                            xTarget = ctx.TargetQuadrant.Placements.Min(p => p.CenterX) - gap;
                            yTarget = cy;
                            break;
                        case ChildStackDirection.Up:
                            yTarget = ctx.TargetQuadrant.Placements.Max(p => p.CenterY) + gap;
                            xTarget = cx;
                            break;
                        // Down, and any other direction value, stacks below the lowest existing
                        // placement.
                        default:
                            yTarget = ctx.TargetQuadrant.Placements.Min(p => p.CenterY) - gap;
                            xTarget = cx;
                            break;
                    }
                }
            }

            // Target is in world coordinates (the village quadrant center).
            ctx.PlacementBaseX = xTarget;
            ctx.PlacementBaseY = yTarget;

            // Z is forced to 0, so elements are only shifted in plan and keep their elevations.
            // Example: To origin (10,20) and target (320,50) give a translation of (310,30).
            ctx.Translation = new XYZ(
                xTarget - toOrigin.X,
                yTarget - toOrigin.Y,
                0);

            Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(ComputeTranslation)}: " +
                           $"To origin=({toOrigin.X:F2},{toOrigin.Y:F2}) → " +
                           $"target=({xTarget:F2},{yTarget:F2}) " +
                           $"mode={ctx.Mode} " +
                           $"translation=({ctx.Translation.X:F2},{ctx.Translation.Y:F2})");
        }

        private static bool ValidateScopeBoxTemplate(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ValidateScopeBoxTemplate)}");

            // The bounding box is passed to the lookup. Only a null result is rejected, and any
            // scope box can serve as the template.
            Element? templateBox = RdoScopeBoxManager.GetAnyScopeBox(ctx.Doc, ctx.SourceBoundingBox);
            if (templateBox is null)
            {
                ctx.ErrorMessage = "No scope box found in the document. Please create at least one scope box before running this command.";
                Logger.LogWarning($"{nameof(MasterProjectService)}.{nameof(ValidateScopeBoxTemplate)}: {ctx.ErrorMessage}");
                return false;
            }

            ctx.TemplateScopeBox = templateBox;
            return true;
        }

        #endregion

        #region Placement Execution

        private static bool ExecutePlacement(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ExecutePlacement)}");

            // All primary steps run as separate transactions inside one group. Assimilate merges
            // them into a single undo entry, and RollBack undoes the disjoin, move and scope box
            // work together if any step throws.
            using (var group = new TransactionGroup(ctx.Doc, "Master Project: Place Quadrant"))
            {
                group.Start();

                try
                {
                    if (ctx.Mode == MasterProjectPlacementMode.AddChildOption)
                    {
                        // AddChildOption skips the initial placement block —
                        // children are created by CreateAllChildren after this block.
                    }
                    else
                    {
                        // 1. Disjoin wall ends from walls outside the polygon
                        DisjoinWallsAtBoundary(ctx);

                        // 2. Move collected elements to the target quadrant
                        MoveElementsToQuadrant(ctx);

                        if (ctx.Mode == MasterProjectPlacementMode.AddToExistingScopeBox)
                        {
                            // Reuse the chosen scope box — no template copy, no From plane
                            // drawing, and no rename. The existing box already
                            // claims its quadrant cell, so its planes ARE the quadrant.
                            ctx.NewScopeBoxId = ctx.ExistingScopeBoxId;
                            // The existing box is recorded as the new box, so the option save and
                            // the grid entry point at it.
                            ctx.NewScopeBox = ctx.Doc.GetElement(ctx.ExistingScopeBoxId!);
                        }
                        else
                        {
                            // 3. Copy scope box template, position its From planes, and
                            //    configure the scope box + planes for this quadrant.
                            CopyScopeBoxTemplate(ctx);
                            CreateFromPlanes(ctx);
                            PositionScopeBoxAndPlanes(ctx);
                            ConfigureScopeBoxAndPlanes(ctx);
                        }
                    }

                    group.Assimilate();
                }
                catch (Exception ex)
                {
                    group.RollBack();
                    ctx.ErrorMessage = $"Placement failed: {ex.Message}";
                    Logger.LogError($"{nameof(MasterProjectService)}.{nameof(ExecutePlacement)}", ex);
                    return false;
                }
            } // TransactionGroup assimilated here — place transactions committed

            // 4. Save ScopeBoxOption data — AFTER the commit so transactions are closed
            if (ctx.Mode == MasterProjectPlacementMode.AddChildOption)
            {
                // The count starts at zero in this mode because no primary placement is made; each
                // child that succeeds increments it.
                ctx.TotalPlacementsCreated = 0;
                CreateAllChildren(ctx);
            }
            else
            {
                SaveScopeBoxOptionData(ctx);
                // This counts the primary placement. Each copy that succeeds adds one more in
                // CreateSingleCopy.
                ctx.TotalPlacementsCreated = 1;

                // 5. Create any multi-copies (new quadrant scope box mode only —
                //    children use ChildRuleCodes)
                if (ctx.Mode == MasterProjectPlacementMode.NewQuadrantScopeBox && ctx.CopyCount > 0)
                {
                    CreateAdditionalCopies(ctx);
                }
            }

            // 6. Save village grid quadrant data
            SaveVillageGridData(ctx);

            // Success depends only on ErrorMessage. Copy and child failures are caught and logged
            // without setting it, so they do not make this return false.
            return string.IsNullOrEmpty(ctx.ErrorMessage);
        }

        #endregion

        #region Multi-Copy

        /// <summary>
        /// Resolve an ordered copy's rule code: use the user-entered code from
        /// the wizard when present, otherwise auto-generate as
        /// "{PrimaryRuleID}_COPY{copyNumber}".
        /// </summary>
        private static string ResolveCopyRule(MasterProjectContext ctx, int copyIndex, int copyNumber)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ResolveCopyRule)}");

            // A missing or empty entry falls back to a generated code. Example: RuleCode "A1" for
            // copy 2 gives "A1_COPY2".
            if (copyIndex < ctx.CopyRuleCodes.Count && !string.IsNullOrEmpty(ctx.CopyRuleCodes[copyIndex]))
                return ctx.CopyRuleCodes[copyIndex];

            return $"{ctx.RuleCode}_COPY{copyNumber}";
        }

        /// <summary>
        /// Create additional copies in the same quadrant.
        /// Each copy gets: its own copied geometry, its own scope box copy, and
        /// its own From planes — all offset from the first copy by CopyGapFeet
        /// in the quadrant's stack direction.
        /// </summary>
        private static void CreateAdditionalCopies(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CreateAdditionalCopies)}");

            Document doc = ctx.Doc;

            for (int copyIndex = 0; copyIndex < ctx.CopyCount; copyIndex++)
            {
                CreateSingleCopy(ctx, doc, copyIndex);
            }
        }

        /// <summary>
        /// Create one copy: copy geometry, create scope box copy, create From planes,
        /// position, configure, save option — all wrapped in a transaction group.
        /// </summary>
        private static void CreateSingleCopy(MasterProjectContext ctx, Document doc, int copyIndex)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CreateSingleCopy)}");

            // copyIndex is 0-based and copyNumber is 1-based; the number is used for names,
            // offsets and generated rule codes.
            int copyNumber = copyIndex + 1; // 1-based: Copy 1, Copy 2, ...
            string copyRule = ResolveCopyRule(ctx, copyIndex, copyNumber);
            string copyDisplayName = $"{ctx.DisplayName} Copy {copyNumber}";

            // Offset direction depends on quadrant
            XYZ copyOffset = ctx.StackDirection.ToVector(copyNumber * ctx.CopyGapFeet);

            // Compute the translation for this copy: base translation + copy offset
            XYZ copyTranslation = new XYZ(
                ctx.Translation.X + copyOffset.X,
                ctx.Translation.Y + copyOffset.Y,
                0);

            Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(CreateSingleCopy)}: " +
                           $"Creating copy {copyNumber}/{ctx.CopyCount} — " +
                           $"rule='{copyRule}' offset=({copyOffset.X:F0},{copyOffset.Y:F0})");

            // All per-copy operations inside a single nested transaction group
            using (var copyGroup = new TransactionGroup(doc, $"Master Project: Copy {copyNumber}"))
            {
                copyGroup.Start();

                try
                {
                    // 1. Copy the collected elements to the target quadrant
                    //    (no disjoin or unpin — done at primary placement)
                    CopyMovedGeometry(ctx, doc, copyOffset, copyNumber);

                    // 2. Duplicate the scope box template for this copy
                    Element? copyScopeBox = CreateCopyScopeBox(ctx, doc, copyNumber);

                    // 3. Create From planes for this copy
                    var copyPlanes = CreateCopyFromPlanes(ctx, doc, copyNumber);
                    ReferencePlane? xCopyFrom = copyPlanes.Item1;
                    ReferencePlane? yCopyFrom = copyPlanes.Item2;

                    // 4. Position: move scope box + planes to target
                    PositionCopy(doc, copyScopeBox, xCopyFrom, yCopyFrom, copyTranslation, copyNumber);

                    // 5. Configure: name and associate planes
                    ConfigureCopyScopeBox(doc, copyDisplayName, copyNumber, copyScopeBox, xCopyFrom, yCopyFrom);

                    copyGroup.Assimilate();

                    // 6. Save ScopeBoxOption AFTER commit — transactions must be closed
                    SaveCopyOption(doc, ctx, copyScopeBox, copyRule, xCopyFrom, yCopyFrom);

                    ctx.TotalPlacementsCreated++;
                    Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(CreateSingleCopy)}: " +
                                   $"Copy {copyNumber} complete — rule='{copyRule}'");
                }
                catch (Exception ex)
                {
                    // A failed copy is rolled back and skipped. TotalPlacementsCreated is not
                    // incremented, and the loop continues with the next copy.
                    if (!copyGroup.HasEnded())
                        copyGroup.RollBack();
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>Copy the collected elements to the target quadrant (geometry only, no scope box).</summary>
        private static void CopyMovedGeometry(MasterProjectContext ctx, Document doc, XYZ copyOffset, int copyNumber)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CopyMovedGeometry)}");

            using (var move = new Transaction(doc, $"Master Project: Copy elements #{copyNumber}"))
            {
                SuppressWarnings(move);
                move.Start();
                ElementTransformUtils.CopyElements(doc, ctx.CollectedElemIds, copyOffset);
                move.Commit();
            }
        }

        /// <summary>Copy the scope box template for a specific copy and find the new box.</summary>
        private static Element? CreateCopyScopeBox(MasterProjectContext ctx, Document doc, int copyNumber)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CreateCopyScopeBox)}");

            Element? copyScopeBox = null;

            using (var copyScope = new Transaction(doc, $"Master Project: Copy scope box #{copyNumber}"))
            {
                SuppressWarnings(copyScope);
                copyScope.Start();
                // A copy with Transform.Identity lands on top of the template. The result can hold
                // more ids than were passed in, so the scope box is picked out by its category; if
                // several match, the last one wins.
                var result = ElementTransformUtils.CopyElements(
                    doc,
                    new List<ElementId> { ctx.TemplateScopeBox!.Id },
                    doc,
                    Transform.Identity,
                    null);
                copyScope.Commit();

                if (result is not null)
                {
                    foreach (ElementId ceid in result)
                    {
                        Element cElem = doc.GetElement(ceid);
                        if (cElem is null) continue;
                        var cCat = cElem.Category;
                        if (cCat is not null && cCat.Id.Value == (long)BuiltInCategory.OST_VolumeOfInterest)
                        {
                            copyScopeBox = cElem;
                        }
                    }
                }
            }

            return copyScopeBox;
        }

        /// <summary>Duplicate the To reference planes for the target quadrant and identify them.</summary>
        private static (ReferencePlane? X, ReferencePlane? Y) CreateCopyFromPlanes(
            MasterProjectContext ctx, Document doc, int copyNumber)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CreateCopyFromPlanes)}");

            ReferencePlane? xCopyFrom = null;
            ReferencePlane? yCopyFrom = null;

            using (var copyPlanes = new Transaction(doc, $"Master Project: Create From planes #{copyNumber}"))
            {
                SuppressWarnings(copyPlanes);
                copyPlanes.Start();
                var copyPlanesResult = ElementTransformUtils.CopyElements(
                    doc,
                    new List<ElementId> { ctx.ToPlaneX!.Id, ctx.ToPlaneY!.Id },
                    doc,
                    Transform.Identity,
                    null);
                copyPlanes.Commit();

                if (copyPlanesResult is not null)
                {
                    foreach (ElementId planeId in copyPlanesResult)
                    {
                        var plane = doc.GetElement(planeId) as ReferencePlane;
                        if (plane is null) continue;
                        int axis = PlaneAxis(plane);
                        // A plane that cannot be classified (axis 0) is dropped. If both copies
                        // classify to the same axis, the later one overwrites the earlier and the
                        // other slot stays null.
                        if (axis == 1) xCopyFrom = plane;
                        else if (axis == 2) yCopyFrom = plane;
                    }
                }
            }

            return (xCopyFrom, yCopyFrom);
        }

        /// <summary>Position the copied scope box and From planes at the target quadrant.</summary>
        private static void PositionCopy(
            Document doc,
            Element? copyScopeBox,
            ReferencePlane? xCopyFrom,
            ReferencePlane? yCopyFrom,
            XYZ copyTranslation,
            int copyNumber)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(PositionCopy)}");

            ElementId? copyScopeBoxId = copyScopeBox?.Id;

            using (var copyPosition = new Transaction(doc, $"Master Project: Position copy #{copyNumber}"))
            {
                SuppressWarnings(copyPosition);
                copyPosition.Start();

                if (copyScopeBoxId is not null)
                    ElementTransformUtils.MoveElements(doc, new List<ElementId> { copyScopeBoxId }, copyTranslation);

                if (xCopyFrom is not null || yCopyFrom is not null)
                {
                    var posIds = new List<ElementId>();
                    if (xCopyFrom is not null) posIds.Add(xCopyFrom.Id);
                    if (yCopyFrom is not null) posIds.Add(yCopyFrom.Id);
                    ElementTransformUtils.MoveElements(doc, posIds, copyTranslation);
                }

                copyPosition.Commit();
            }
        }

        /// <summary>Configure the copied scope box: clear inherited associations, name and associate planes.</summary>
        private static void ConfigureCopyScopeBox(
            Document doc,
            string copyDisplayName,
            int copyNumber,
            Element? copyScopeBox,
            ReferencePlane? xCopyFrom,
            ReferencePlane? yCopyFrom)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ConfigureCopyScopeBox)}");

            ElementId? copyScopeBoxId = copyScopeBox?.Id;

            using (var copyConfigure = new Transaction(doc, $"Master Project: Configure copy #{copyNumber}"))
            {
                SuppressWarnings(copyConfigure);
                copyConfigure.Start();

                // Unassociate all inherited references
                if (copyScopeBoxId is not null)
                    RdoScopeBoxManager.ClearDatumAssociations(doc, copyScopeBoxId);

                // From planes: name + associate
                AssociateFromPlane(xCopyFrom, $"MP From X - {copyDisplayName}", copyScopeBoxId);
                AssociateFromPlane(yCopyFrom, $"MP From Y - {copyDisplayName}", copyScopeBoxId);

                copyConfigure.Commit();
            }
        }

        /// <summary>Save the ScopeBoxOption for a single copy scope box.</summary>
        private static void SaveCopyOption(
            Document doc,
            MasterProjectContext ctx,
            Element? copyScopeBox,
            string copyRule,
            ReferencePlane? xCopyFrom,
            ReferencePlane? yCopyFrom)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(SaveCopyOption)}");

            // With no scope box there is nothing to attach an option to, so the copy is left
            // without a saved ScopeBoxOption.
            if (copyScopeBox is null) return;

            var sbWiz = new ScopeBoxOpt();
            sbWiz.ScopeBox = copyScopeBox;

            var copyCond = new ScopeBoxOptCond(sbWiz, "");
            copyCond.Rule = copyRule;
            copyCond.FromPlane1 = xCopyFrom;
            copyCond.FromPlane2 = yCopyFrom;
            copyCond.ToPlane1 = ctx.ToPlaneX;
            copyCond.ToPlane2 = ctx.ToPlaneY;

            if (xCopyFrom is not null && yCopyFrom is not null)
            {
                copyCond.xyzFrom = ProjectTools.GetIntersect(
                    ProjectTools.GetLineFromRefPlane(xCopyFrom),
                    ProjectTools.GetLineFromRefPlane(yCopyFrom));
                copyCond.FromPlanesSet = copyCond.xyzFrom is not null;
            }

            if (ctx.ToPlaneX is not null && ctx.ToPlaneY is not null)
            {
                copyCond.xyzTo = ProjectTools.GetIntersect(
                    ProjectTools.GetLineFromRefPlane(ctx.ToPlaneX),
                    ProjectTools.GetLineFromRefPlane(ctx.ToPlaneY));
                copyCond.ToPlanesSet = copyCond.xyzTo is not null;
            }

            // Exactly one condition is stored, which ties this box to a single rule.
            sbWiz.Conditions.Clear();
            sbWiz.Conditions.Add(copyCond);

            string optErr = string.Empty;
            OptionTools.SaveScopeBoxOption(doc, sbWiz, ref optErr);
            if (!string.IsNullOrEmpty(optErr))
                throw new InvalidOperationException($"Option data save failed for rule '{copyRule}': {optErr}");
        }

        #endregion

        #region Child Stacking (AddChildOption)

        /// <summary>
        /// Create child placements for AddChildOption mode.
        /// Each child gets: copied geometry at a stair-step offset, a scope box copy,
        /// From planes copied from the parent's To planes, and its own ScopeBoxOption.
        /// </summary>
        #region Child Helpers (AddChildOption)

        private static void CreateAllChildren(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CreateAllChildren)}");

            Document doc = ctx.Doc;

            var parentPlanes = ResolveParentToPlanes(ctx, doc);
            ReferencePlane? parentToX = parentPlanes.X;
            ReferencePlane? parentToY = parentPlanes.Y;

            Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(CreateAllChildren)}: " +
                $"Parent To planes — X={parentToX?.Id.Value.ToString() ?? "null"} Y={parentToY?.Id.Value.ToString() ?? "null"}");

            // Cumulative step vector per child
            XYZ stepVector = ctx.ChildDirection.ToVector(ctx.ChildGapFeet);

            for (int childIndex = 0; childIndex < ctx.ChildCount; childIndex++)
            {
                CreateSingleChild(ctx, doc, childIndex, stepVector, parentToX, parentToY);
            }

            // Check for overflow beyond parent bounding box
            WarnIfChildrenExceedParent(ctx, doc);

            // Delete original geometry only when at least one child holds a copy of it.
            if (ctx.TotalPlacementsCreated > 0)
                DeleteOriginalChildGeometry(ctx, doc);
        }

        /// <summary>
        /// Resolve the parent scope box's To planes from its associated reference
        /// planes (first X and first Y found), falling back to the wizard's To planes.
        /// </summary>
        private static (ReferencePlane? X, ReferencePlane? Y) ResolveParentToPlanes(MasterProjectContext ctx, Document doc)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ResolveParentToPlanes)}");

            ReferencePlane? parentToX = null;
            ReferencePlane? parentToY = null;

            // The first X plane and the first Y plane found win, and later planes on the same axis
            // are ignored.
            foreach (ReferencePlane plane in GetScopeBoxReferencePlanes(doc, ctx.ExistingScopeBoxId))
            {
                int axis = PlaneAxis(plane);
                if (axis == 1 && parentToX is null)
                    parentToX = plane;
                else if (axis == 2 && parentToY is null)
                    parentToY = plane;
            }

            // Fallback to wizard TO planes
            if (parentToX is null) parentToX = ctx.ToPlaneX;
            if (parentToY is null) parentToY = ctx.ToPlaneY;

            return (parentToX, parentToY);
        }

        /// <summary>
        /// Collect the reference planes associated with the given scope box.
        /// </summary>
        private static List<ReferencePlane> GetScopeBoxReferencePlanes(Document doc, ElementId? scopeBoxId)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(GetScopeBoxReferencePlanes)}");

            var planes = new List<ReferencePlane>();

            if (scopeBoxId is null || scopeBoxId == ElementId.InvalidElementId)
                return planes;

            foreach (Element planeElem in OptionTools.GetScopeBoxPlanes(doc, scopeBoxId))
            {
                if (planeElem is ReferencePlane rp)
                    planes.Add(rp);
            }

            return planes;
        }

        /// <summary>
        /// Determine which axis a reference plane represents.
        /// Axis 1 = X-direction, Axis 2 = Y-direction, 0 = unknown.
        /// </summary>
        private static int PlaneAxis(ReferencePlane rp)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(PlaneAxis)}");

            try
            {
                XYZ normal = rp.GetPlane().Normal;
                // A tie, such as a normal of (0.7071, 0.7071, 0), classifies as Y (axis 2), which
                // matches the rule in AdoptScopeBoxPlaneAsFromPlane and CreateFromPlanes.
                return Math.Abs(normal.X) > Math.Abs(normal.Y) ? 1 : 2;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                return 0;
            }
        }

        /// <summary>Create a single child: copy geometry, create scope box, planes, options.</summary>
        private static void CreateSingleChild(
            MasterProjectContext ctx,
            Document doc,
            int childIndex,
            XYZ stepVector,
            ReferencePlane? xParentToPlane,
            ReferencePlane? yParentToPlane)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CreateSingleChild)}");

            int childNumber = childIndex + 1;
            string childRule = ResolveChildRule(ctx, childIndex, childNumber);
            string childDisplayName = $"{ctx.DisplayName} Child {childNumber}";

            // Compute this child's absolute offset from the target origin
            XYZ childOffset = new XYZ(
                stepVector.X * childNumber,
                stepVector.Y * childNumber,
                0);

            Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(CreateSingleChild)}: " +
                $"Creating child {childNumber}/{ctx.ChildCount} — " +
                $"rule='{childRule}' direction={ctx.ChildDirection.ToLabel()} " +
                $"offset=({childOffset.X:F0},{childOffset.Y:F0})");

            // All per-child operations inside a nested transaction group
            using (var childGroup = new TransactionGroup(doc, $"Master Project: Child {childNumber}"))
            {
                childGroup.Start();

                try
                {
                    // 1. Copy collected element geometry to child's position
                    //    (no disjoin/unpin — done at parent placement)
                    CopyChildGeometry(ctx, doc, childOffset, childNumber);

                    // 2. Duplicate the parent's scope box and planes for this child
                    var child = BuildChildScopeBoxAndPlanes(
                        ctx, doc, childNumber, childOffset, xParentToPlane, yParentToPlane);
                    Element? childScopeBox = child.ScopeBox;
                    ReferencePlane? xChildFrom = child.XPlane;
                    ReferencePlane? yChildFrom = child.YPlane;

                    // 3. Configure: name planes and associate them
                    ConfigureChildScopeBox(
                        doc,
                        childDisplayName,
                        childNumber,
                        childScopeBox,
                        xChildFrom,
                        yChildFrom);

                    childGroup.Assimilate();

                    // 4. Save ScopeBoxOption AFTER group assimilated — transactions closed
                    SaveChildOption(
                        doc,
                        childScopeBox,
                        childRule,
                        xChildFrom,
                        yChildFrom,
                        xParentToPlane,
                        yParentToPlane);

                    ctx.TotalPlacementsCreated++;
                    Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(CreateSingleChild)}: " +
                        $"Child {childNumber} complete — rule='{childRule}'");
                }
                catch (Exception ex)
                {
                    // A failed child is rolled back and skipped, and the loop continues with the
                    // next child.
                    if (!childGroup.HasEnded())
                        childGroup.RollBack();
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>Resolve a child's rule code — user-entered or auto-generated.</summary>
        private static string ResolveChildRule(MasterProjectContext ctx, int childIndex, int childNumber)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ResolveChildRule)}");

            if (childIndex < ctx.ChildRuleCodes.Count && !string.IsNullOrEmpty(ctx.ChildRuleCodes[childIndex]))
                return ctx.ChildRuleCodes[childIndex];
            // Example: RuleCode "A1" for child 3 gives "A1_CHILD3".
            return $"{ctx.RuleCode}_CHILD{childNumber}";
        }

        /// <summary>Copy the collected elements to a child's position (geometry only).</summary>
        private static void CopyChildGeometry(MasterProjectContext ctx, Document doc, XYZ childOffset, int childNumber)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CopyChildGeometry)}");

            using (var move = new Transaction(doc, $"Master Project: Copy child elements #{childNumber}"))
            {
                SuppressWarnings(move);
                move.Start();
                ElementTransformUtils.CopyElements(doc, ctx.CollectedElemIds, childOffset);
                move.Commit();
            }
        }

        /// <summary>Create the child's scope box copy and its From planes, moved to its stacking offset.</summary>
        private static (Element? ScopeBox, ReferencePlane? XPlane, ReferencePlane? YPlane)
            BuildChildScopeBoxAndPlanes(
                MasterProjectContext ctx,
                Document doc,
                int childNumber,
                XYZ childOffset,
                ReferencePlane? xParentToPlane,
                ReferencePlane? yParentToPlane)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(BuildChildScopeBoxAndPlanes)}");

            // When no existing box is set, the template box is used as the parent, so the children
            // are stacked from the template's centre.
            ElementId? parentScopeBoxId = ctx.ExistingScopeBoxId;
            if (parentScopeBoxId is null || parentScopeBoxId == ElementId.InvalidElementId)
                parentScopeBoxId = ctx.TemplateScopeBox!.Id;

            Element parentScopeBox = doc.GetElement(parentScopeBoxId);
            var parentBb = parentScopeBox?.get_BoundingBox(null);
            // A parent with no bounding box is treated as centred at the origin, so child targets
            // become the raw offsets.
            double parentCenterX = parentBb is not null ? (parentBb.Min.X + parentBb.Max.X) / 2.0 : 0;
            double parentCenterY = parentBb is not null ? (parentBb.Min.Y + parentBb.Max.Y) / 2.0 : 0;

            // Absolute target: parent center + this child's stacking offset
            double xChildTarget = parentCenterX + childOffset.X;
            double yChildTarget = parentCenterY + childOffset.Y;

            Element? childScopeBox = null;
            ReferencePlane? xChildFrom = null;
            ReferencePlane? yChildFrom = null;

            using (var childGeo = new Transaction(doc, $"Master Project: Create child scope box + planes #{childNumber}"))
            {
                SuppressWarnings(childGeo);
                childGeo.Start();

                // Copy scope box and move to child target
                childScopeBox = CopyChildScopeBox(ctx, doc, xChildTarget, yChildTarget);

                // Copy From planes and move to same child target
                var copiedPlanes = CopyChildFromPlanes(doc, xParentToPlane, yParentToPlane, childOffset);
                xChildFrom = copiedPlanes.XPlane;
                yChildFrom = copiedPlanes.YPlane;

                childGeo.Commit();
            }

            return (childScopeBox, xChildFrom, yChildFrom);
        }

        /// <summary>Copy the template scope box for a child and move it to the target position.</summary>
        private static Element? CopyChildScopeBox(
            MasterProjectContext ctx, Document doc, double xChildTarget, double yChildTarget)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CopyChildScopeBox)}");

            Element? childScopeBox = null;
            ElementId? childScopeBoxId = null;
            var copyResult = ElementTransformUtils.CopyElements(
                doc,
                new List<ElementId> { ctx.TemplateScopeBox!.Id },
                doc,
                Transform.Identity,
                null);
            if (copyResult is not null)
            {
                foreach (ElementId ceid in copyResult)
                {
                    Element? cElem = doc.GetElement(ceid);
                    if (cElem is null) continue;
                    var cCat = cElem.Category;
                    if (cCat is not null && cCat.Id.Value == (long)BuiltInCategory.OST_VolumeOfInterest)
                    {
                        childScopeBoxId = ceid;
                        childScopeBox = cElem;
                    }
                }
            }

            if (childScopeBoxId is not null)
            {
                var boxBb = ctx.TemplateScopeBox!.get_BoundingBox(null);
                if (boxBb is not null)
                {
                    double boxCx = (boxBb.Min.X + boxBb.Max.X) / 2.0;
                    double boxCy = (boxBb.Min.Y + boxBb.Max.Y) / 2.0;
                    // The box is always copied from the template, so it is moved by the target
                    // minus the template's centre. Example: template centre (5,5) and target
                    // (155,5) give a move of (150,0).
                    ElementTransformUtils.MoveElements(
                        doc,
                        new List<ElementId> { childScopeBoxId },
                        new XYZ(xChildTarget - boxCx, yChildTarget - boxCy, 0));
                }
            }

            return childScopeBox;
        }

        /// <summary>Copy the parent's TO planes for a child and move them to its stacking offset.</summary>
        private static (ReferencePlane? XPlane, ReferencePlane? YPlane) CopyChildFromPlanes(
            Document doc,
            ReferencePlane? xParentToPlane,
            ReferencePlane? yParentToPlane,
            XYZ childOffset)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CopyChildFromPlanes)}");

            // With no parent planes at all, the child gets no From planes, and its option is saved
            // without a From intersection.
            if (xParentToPlane is null && yParentToPlane is null)
                return (null, null);

            var fromIds = new List<ElementId>();
            if (xParentToPlane is not null) fromIds.Add(xParentToPlane.Id);
            if (yParentToPlane is not null) fromIds.Add(yParentToPlane.Id);

            var copiedPlanes = ElementTransformUtils.CopyElements(
                doc,
                fromIds,
                doc,
                Transform.Identity,
                null);

            if (copiedPlanes is null)
                return (null, null);

            ReferencePlane? xChildFrom = null;
            ReferencePlane? yChildFrom = null;
            var childIds = new List<ElementId>();

            foreach (ElementId cid in copiedPlanes)
            {
                var plane = doc.GetElement(cid) as ReferencePlane;
                if (plane is null) continue;
                childIds.Add(cid);

                int axis = PlaneAxis(plane);
                if (axis == 1) xChildFrom = plane;
                else if (axis == 2) yChildFrom = plane;
            }

            if (copiedPlanes.Count > 0)
                ElementTransformUtils.MoveElements(doc, childIds, childOffset);

            return (xChildFrom, yChildFrom);
        }

        /// <summary>Name the child's copied From planes and associate them to the child scope box.</summary>
        private static void ConfigureChildScopeBox(
            Document doc,
            string childDisplayName,
            int childNumber,
            Element? childScopeBox,
            ReferencePlane? xChildFrom,
            ReferencePlane? yChildFrom)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ConfigureChildScopeBox)}");

            ElementId? childScopeBoxId = childScopeBox?.Id;

            using (var childConfigure = new Transaction(doc, $"Master Project: Configure child #{childNumber}"))
            {
                SuppressWarnings(childConfigure);
                childConfigure.Start();

                // Unassociate inherited references
                if (childScopeBoxId is not null)
                    RdoScopeBoxManager.ClearDatumAssociations(doc, childScopeBoxId);

                AssociateFromPlane(xChildFrom, $"MP From X - {childDisplayName}", childScopeBoxId);
                AssociateFromPlane(yChildFrom, $"MP From Y - {childDisplayName}", childScopeBoxId);

                childConfigure.Commit();
            }
        }

        /// <summary>Rename a single plane and associate it to the given scope box.</summary>
        private static void AssociateFromPlane(ReferencePlane? plane, string planeName, ElementId? childScopeBoxId)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(AssociateFromPlane)}");

            if (plane is null)
                return;

            try
            {
                // A rejected name is logged and skipped; association is still attempted
                // afterwards.
                plane.Name = planeName;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            if (childScopeBoxId is not null)
            {
                try
                {
                    RdoScopeBoxManager.AssociatePlaneToScopeBox(plane, childScopeBoxId);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>Save ScopeBoxOption for a child scope box.</summary>
        private static void SaveChildOption(
            Document doc,
            Element? childScopeBox,
            string childRule,
            ReferencePlane? xChildFrom,
            ReferencePlane? yChildFrom,
            ReferencePlane? xParentToPlane,
            ReferencePlane? yParentToPlane)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(SaveChildOption)}");

            if (childScopeBox is null) return;

            var sbOpt = new GarbeRen.Revit.Models.ScopeBoxOpt();
            sbOpt.ScopeBox = childScopeBox;

            var childCond = new GarbeRen.Revit.Models.ScopeBoxOptCond(sbOpt, "");
            childCond.Rule = childRule;
            childCond.FromPlane1 = xChildFrom;
            childCond.FromPlane2 = yChildFrom;
            childCond.ToPlane1 = xParentToPlane;
            childCond.ToPlane2 = yParentToPlane;

            if (xChildFrom is not null && yChildFrom is not null)
            {
                childCond.xyzFrom = ProjectTools.GetIntersect(
                    ProjectTools.GetLineFromRefPlane(xChildFrom),
                    ProjectTools.GetLineFromRefPlane(yChildFrom));
                childCond.FromPlanesSet = childCond.xyzFrom is not null;
            }

            if (xParentToPlane is not null && yParentToPlane is not null)
            {
                childCond.xyzTo = ProjectTools.GetIntersect(
                    ProjectTools.GetLineFromRefPlane(xParentToPlane),
                    ProjectTools.GetLineFromRefPlane(yParentToPlane));
                childCond.ToPlanesSet = childCond.xyzTo is not null;
            }

            sbOpt.Conditions.Clear();
            sbOpt.Conditions.Add(childCond);

            string optErr = string.Empty;
            OptionTools.SaveScopeBoxOption(doc, sbOpt, ref optErr);
            if (!string.IsNullOrEmpty(optErr))
                throw new InvalidOperationException($"Option data save failed for rule '{childRule}': {optErr}");
        }

        /// <summary>Log a warning if children may extend beyond the parent scope box bounding box.</summary>
        private static void WarnIfChildrenExceedParent(MasterProjectContext ctx, Document doc)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(WarnIfChildrenExceedParent)}");

            if (ctx.ExistingScopeBoxId is null || ctx.ExistingScopeBoxId == ElementId.InvalidElementId)
                return;

            Element parentBox = doc.GetElement(ctx.ExistingScopeBoxId);
            if (parentBox is null) return;

            var parentBb = parentBox.get_BoundingBox(null);
            if (parentBb is null) return;

            // Example: 4 children at 50 ft is 200 ft, and against a parent width of 180 ft this
            // logs the warning. Nothing is resized or blocked.
            double totalOffset = ctx.ChildCount * ctx.ChildGapFeet;
            double parentWidth = parentBb.Max.X - parentBb.Min.X;
            double parentHeight = parentBb.Max.Y - parentBb.Min.Y;

            bool fits = true;
            if (ctx.ChildDirection == ChildStackDirection.Right || ctx.ChildDirection == ChildStackDirection.Left)
            {
                if (totalOffset > parentWidth) fits = false;
            }
            else
            {
                if (totalOffset > parentHeight) fits = false;
            }

            if (!fits)
            {
                Logger.LogWarning($"{nameof(MasterProjectService)}.{nameof(WarnIfChildrenExceedParent)}: " +
                    $"Children may extend beyond parent scope box. Consider resizing the parent scope box " +
                    $"to fit all {ctx.ChildCount} children.");
            }
        }

        /// <summary>
        /// Delete the original child elements that were collected and stacked.
        /// They were copied into each child scope box during stacking, so the
        /// originals are removed to leave only the child copies.
        /// </summary>
        private static void DeleteOriginalChildGeometry(MasterProjectContext ctx, Document doc)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(DeleteOriginalChildGeometry)}");

            // With nothing collected there is nothing to delete, so no transaction is opened.
            if (ctx.CollectedElemIds.Count == 0)
                return;

            using (var tr = new Transaction(doc, "Master Project: Delete original child geometry"))
            {
                SuppressWarnings(tr);
                tr.Start();

                try
                {
                    doc.Delete(ctx.CollectedElemIds);
                    tr.Commit();

                    // In this mode the count records deleted originals rather than moved elements.
                    ctx.MovedElementCount = ctx.CollectedElemIds.Count;

                    Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(DeleteOriginalChildGeometry)}: " +
                        $"Deleted {ctx.CollectedElemIds.Count} original elements " +
                        $"(now only in child scope boxes)");
                }
                catch (Exception ex)
                {
                    tr.RollBack();
                    Logger.LogWarning(ex);
                }
            }
        }

        #endregion

        #endregion

        #region Wall Disjoin

        /// <summary>
        /// Disjoin all wall ends that extend beyond the selected polygon.
        /// Walls crossing the boundary are disjoined at each end so that
        /// moving the quadrant doesn't drag portions of the original walls
        /// with it. Also un-pins all collected elements.
        ///
        /// A wall end is disjoined ONLY when no other collected wall shares
        /// that endpoint. This preserves legitimate T/L wall joins within the
        /// quadrant.
        /// </summary>
        private static void DisjoinWallsAtBoundary(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(DisjoinWallsAtBoundary)}");

            Document doc = ctx.Doc;

            using (var tr = new Transaction(doc, "Master Project: Disjoin walls and unpin elements"))
            {
                SuppressWarnings(tr);
                tr.Start();

                try
                {
                    int disjoinCount = 0;
                    int unpinCount = 0;

                    foreach (ElementId elemId in ctx.CollectedElemIds)
                    {
                        Element elem = doc.GetElement(elemId);
                        if (elem is null || !elem.IsValidObject) continue;

                        // Un-pin any pinned element
                        if (elem.Pinned)
                        {
                            // Pinned elements would block the move and copy steps, so every
                            // collected element is unpinned first, not just walls.
                            elem.Pinned = false;
                            unpinCount++;
                        }

                        // Disjoin wall ends that extend beyond the polygon
                        if (elem is Wall wall && wall.Location is LocationCurve loc)
                        {
                            disjoinCount += DisjoinWallEnds(wall, loc, doc, ctx.CollectedElemIds, elemId);
                        }
                    }

                    tr.Commit();

                    Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(DisjoinWallsAtBoundary)}: " +
                                   $"Disjoined {disjoinCount} wall ends, unpinned {unpinCount} elements");
                }
                catch (Exception ex)
                {
                    // A failure here is only logged and the placement continues with the move. The
                    // move then runs with whatever disjoining took effect.
                    tr.RollBack();
                    Logger.LogWarning($"{nameof(MasterProjectService)}.{nameof(DisjoinWallsAtBoundary)}: {ex.Message}");
                }
            }
        }

        /// <summary>
        /// Disjoin a single wall's ends, but only when no other collected wall
        /// shares the endpoint. Preserves legitimate T/L wall joins inside the
        /// quadrant.
        /// </summary>
        private static int DisjoinWallEnds(
            Wall wall,
            LocationCurve loc,
            Document doc,
            List<ElementId> collectedIds,
            ElementId wallId)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(DisjoinWallEnds)}");

            int count = 0;

            // End indices 0 and 1 are the curve's start and end points.
            for (int end = 0; end < 2; end++)
            {
                try
                {
                    XYZ endPt = loc.Curve.GetEndPoint(end);
                    bool sharedWithInside = SharesEndpointWithInsideWall(
                        doc, collectedIds, wallId, endPt);

                    if (!sharedWithInside)
                    {
                        // This stops the wall end from joining walls left behind, so the move does
                        // not stretch or drag outside walls.
                        WallUtils.DisallowWallJoinAtEnd(wall, end);
                        count++;
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(DisjoinWallEnds)}: " +
                                    $"Could not disjoin wall {wallId.Value} end {end} — {ex.Message}");
                }
            }

            return count;
        }

        /// <summary>
        /// Returns true if any OTHER collected wall has an endpoint within
        /// 0.01 ft of the supplied wall-end point.
        /// </summary>
        private static bool SharesEndpointWithInsideWall(
            Document doc,
            List<ElementId> collectedIds,
            ElementId selfId,
            XYZ endPt)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(SharesEndpointWithInsideWall)}");

            foreach (ElementId otherId in collectedIds)
            {
                // A wall must not match its own endpoints, or every end would count as shared and
                // nothing would ever be disjoined.
                if (otherId == selfId) continue;

                if (!(doc.GetElement(otherId) is Wall other)) continue;
                if (!(other.Location is LocationCurve otherLoc)) continue;

                XYZ otherStart = otherLoc.Curve.GetEndPoint(0);
                XYZ otherEnd = otherLoc.Curve.GetEndPoint(1);

                // Lengths are in feet, so 0.01 ft (about 3 mm) is the tolerance for endpoints
                // counted as shared.
                if (endPt.DistanceTo(otherStart) < 0.01 ||
                    endPt.DistanceTo(otherEnd) < 0.01)
                {
                    return true;
                }
            }

            return false;
        }

        #endregion

        #region Element Move

        /// <summary>
        /// Move all collected elements to the quadrant position.
        /// Move-only — no rotation, merge, or disjoin normalization pass.
        /// </summary>
        private static void MoveElementsToQuadrant(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(MoveElementsToQuadrant)}");

            Document doc = ctx.Doc;
            XYZ translation = ctx.Translation;

            using (var tr = new Transaction(doc, "Master Project: Move elements to quadrant"))
            {
                SuppressWarnings(tr);
                tr.Start();

                try
                {
                    ElementTransformUtils.MoveElements(doc, ctx.CollectedElemIds, translation);

                    // Verify the commit actually succeeded. A move that silently rolls
                    // back would leave the scope box and datum planes at the new
                    // location while the source elements stay behind.
                    var status = tr.Commit();
                    if (status != TransactionStatus.Committed)
                        throw new InvalidOperationException($"Move transaction did not commit (status={status}).");

                    ctx.MovedElementCount = ctx.CollectedElemIds.Count;

                    Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(MoveElementsToQuadrant)}: " +
                                   $"Moved {ctx.MovedElementCount} elements with translation " +
                                   $"({translation.X:F2},{translation.Y:F2})");
                }
                catch
                {
                    // Commit may already have ended the transaction, so rollback is only attempted
                    // while it is still Started. The rethrow lets ExecutePlacement roll back the
                    // whole group.
                    if (tr.GetStatus() == TransactionStatus.Started)
                        tr.RollBack();
                    throw;
                }
            }
        }

        #endregion

        #region Scope Box Template Copy

        /// <summary>
        /// Copy the found template scope box.
        /// Does NOT modify the template scope box or its planes.
        /// </summary>
        private static void CopyScopeBoxTemplate(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CopyScopeBoxTemplate)}");

            Document doc = ctx.Doc;

            using (var tr = new Transaction(doc, "Master Project: Copy scope box template"))
            {
                SuppressWarnings(tr);
                tr.Start();

                var sourceIds = new List<ElementId>
                {
                    ctx.TemplateScopeBox!.Id
                };

                var copiedIds = ElementTransformUtils.CopyElements(
                    doc,
                    sourceIds,
                    doc,
                    Transform.Identity,
                    null);

                // Commit runs before the copies are read back, so the new elements are queried
                // after they are committed.
                tr.Commit();

                // Find the copied scope box by category and record Id/Element
                if (copiedIds is not null)
                {
                    foreach (ElementId ceid in copiedIds)
                    {
                        Element elem = doc.GetElement(ceid);
                        if (elem is null)
                            continue;

                        var cat = elem.Category;
                        // If several scope boxes come back from the copy, the last one is kept.
                        if (cat is not null && cat.Id.Value == (long)BuiltInCategory.OST_VolumeOfInterest)
                        {
                            ctx.NewScopeBoxId = ceid;
                            ctx.NewScopeBox = elem;
                        }
                    }
                }

                Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(CopyScopeBoxTemplate)}: " +
                               $"New scope box Id={ctx.NewScopeBoxId?.Value.ToString() ?? "null"}");
            }
        }

        #endregion

        #region Reference Plane Creation

        /// <summary>
        /// Create From reference planes by duplicating the To reference planes.
        /// The duplicates become the From planes for the new scope box.
        /// </summary>
        private static void CreateFromPlanes(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(CreateFromPlanes)}");

            Document doc = ctx.Doc;

            using (var tr = new Transaction(doc, "Master Project: Create From reference planes"))
            {
                SuppressWarnings(tr);
                tr.Start();

                var sourceIds = new List<ElementId>
                {
                    ctx.ToPlaneX!.Id,
                    ctx.ToPlaneY!.Id
                };

                var copiedIds = ElementTransformUtils.CopyElements(
                    doc,
                    sourceIds,
                    doc,
                    Transform.Identity,
                    null);

                tr.Commit();

                // Identify which copy is X and which is Y by its normal direction.
                // A vertical plane (normal along X) is an X-direction plane;
                // a horizontal plane (normal along Y) is a Y-direction plane.
                if (copiedIds is not null)
                {
                    foreach (ElementId planeId in copiedIds)
                    {
                        var plane = doc.GetElement(planeId) as ReferencePlane;
                        if (plane is null)
                            continue;

                        try
                        {
                            Plane pl = plane.GetPlane();
                            XYZ normal = pl.Normal;

                            // Plane whose surface normal is mostly along X is an X-direction plane
                            if (Math.Abs(normal.X) > Math.Abs(normal.Y))
                                ctx.FromPlaneX = plane;
                            else
                                ctx.FromPlaneY = plane;
                        }
                        catch (Exception ex)
                        {
                            Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(CreateFromPlanes)}: " +
                                           $"Could not classify plane Id={planeId.Value} — {ex.Message}");
                        }
                    }
                }

                Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(CreateFromPlanes)}: " +
                               $"FromPlaneX={ctx.FromPlaneX?.Id.Value.ToString() ?? "null"} " +
                               $"FromPlaneY={ctx.FromPlaneY?.Id.Value.ToString() ?? "null"}");
            }
        }

        #endregion

        #region Scope Box / Plane Positioning

        /// <summary>
        /// Move the scope box copy and the From planes by the same translation
        /// as the moved source elements, so the From-plane intersection lands at
        /// the same position as the moved elements.
        /// </summary>
        private static void PositionScopeBoxAndPlanes(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(PositionScopeBoxAndPlanes)}");

            Document doc = ctx.Doc;

            using (var tr = new Transaction(doc, "Master Project: Move scope box and planes to quadrant"))
            {
                SuppressWarnings(tr);
                tr.Start();

                // Move the new scope box to the quadrant position
                if (ctx.NewScopeBoxId is not null)
                {
                    // This uses the same translation as the elements, so the copied box lands over
                    // the moved content.
                    ElementTransformUtils.MoveElements(
                        doc,
                        new List<ElementId> { ctx.NewScopeBoxId },
                        ctx.Translation);
                }

                // Move the From planes to the same position
                var planeIds = new List<ElementId>();
                if (ctx.FromPlaneX is not null) planeIds.Add(ctx.FromPlaneX.Id);
                if (ctx.FromPlaneY is not null) planeIds.Add(ctx.FromPlaneY.Id);

                if (planeIds.Count > 0)
                {
                    ElementTransformUtils.MoveElements(
                        doc,
                        planeIds,
                        ctx.Translation);
                }

                tr.Commit();
            }
        }

        #endregion

        #region Scope Box Association

        /// <summary>
        /// Rename each From plane with a unique name and associate it to the new
        /// scope box.
        /// </summary>
        private static void ConfigureScopeBoxAndPlanes(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(ConfigureScopeBoxAndPlanes)}");

            Document doc = ctx.Doc;
            string displayName = ctx.DisplayName;

            using (var tr = new Transaction(doc, "Master Project: Configure scope box and planes"))
            {
                SuppressWarnings(tr);
                tr.Start();

                ElementId? newBoxId = ctx.NewScopeBoxId;

                // Clear inherited datum plane associations on the new scope box.
                // The template scope box may have references to other scope boxes'
                // From/To planes which cause Applier cascade (X box → Y box → Z box).
                // Remove all associations before setting our own.
                if (newBoxId is not null)
                    RdoScopeBoxManager.ClearDatumAssociations(doc, newBoxId);

                // Name the From planes and associate them to the new scope box
                if (ctx.FromPlaneX is not null)
                {
                    try
                    {
                        ctx.FromPlaneX.Name = $"MP From X - {displayName}";
                    }
                    catch (Exception ex)
                    {
                        Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(ConfigureScopeBoxAndPlanes)}: " +
                                       $"Could not rename FromPlaneX — {ex.Message}");
                    }
                }

                if (ctx.FromPlaneY is not null)
                {
                    try
                    {
                        ctx.FromPlaneY.Name = $"MP From Y - {displayName}";
                    }
                    catch (Exception ex)
                    {
                        Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(ConfigureScopeBoxAndPlanes)}: " +
                                       $"Could not rename FromPlaneY — {ex.Message}");
                    }
                }

                // Associate FromPlaneX to the new scope box
                if (ctx.FromPlaneX is not null && ctx.NewScopeBoxId is not null)
                {
                    try
                    {
                        RdoScopeBoxManager.AssociatePlaneToScopeBox(
                            ctx.FromPlaneX,
                            ctx.NewScopeBoxId);
                    }
                    catch (Exception)
                    {
                        Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(ConfigureScopeBoxAndPlanes)}: " +
                                       $"Could not associate FromPlaneX to scope box — planes may not intersect. This is non-fatal.");
                    }
                }

                // Associate FromPlaneY to the new scope box
                if (ctx.FromPlaneY is not null && ctx.NewScopeBoxId is not null)
                {
                    try
                    {
                        RdoScopeBoxManager.AssociatePlaneToScopeBox(
                            ctx.FromPlaneY,
                            ctx.NewScopeBoxId);
                    }
                    catch (Exception)
                    {
                        Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(ConfigureScopeBoxAndPlanes)}: " +
                                       $"Could not associate FromPlaneY to scope box — planes may not intersect. This is non-fatal.");
                    }
                }

                tr.Commit();
            }
        }

        #endregion

        #region ScopeBoxOption Save

        /// <summary>
        /// Create and save a ScopeBoxOption for the new scope box with the selected
        /// option rule. The ScopeBoxOption links the scope box to the From/To
        /// references and drives cropping/rotation when the option is applied.
        /// </summary>
        private static void SaveScopeBoxOptionData(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(SaveScopeBoxOptionData)}");

            // Without a new scope box no option is saved and ErrorMessage is left unchanged.
            if (ctx.NewScopeBox is null)
                return;

            // Build the ScopeBoxOption
            var sbWiz = new ScopeBoxOpt();
            sbWiz.ScopeBox = ctx.NewScopeBox;

            var sbCond = new ScopeBoxOptCond(sbWiz, "");
            sbCond.Rule = ctx.RuleCode;
            sbCond.FromPlane1 = ctx.FromPlaneX;
            sbCond.FromPlane2 = ctx.FromPlaneY;
            sbCond.ToPlane1 = ctx.ToPlaneX;
            sbCond.ToPlane2 = ctx.ToPlaneY;

            // Compute from-plane intersection for unrotated bounds
            if (ctx.FromPlaneX is not null && ctx.FromPlaneY is not null)
            {
                sbCond.xyzFrom = ProjectTools.GetIntersect(
                    ProjectTools.GetLineFromRefPlane(ctx.FromPlaneX),
                    ProjectTools.GetLineFromRefPlane(ctx.FromPlaneY));
                // FromPlanesSet is true only when the planes actually intersect. Parallel planes
                // leave it false with xyzFrom null.
                sbCond.FromPlanesSet = sbCond.xyzFrom is not null;
            }

            // Compute to-plane intersection for rotated bounds
            if (ctx.ToPlaneX is not null && ctx.ToPlaneY is not null)
            {
                sbCond.xyzTo = ProjectTools.GetIntersect(
                    ProjectTools.GetLineFromRefPlane(ctx.ToPlaneX),
                    ProjectTools.GetLineFromRefPlane(ctx.ToPlaneY));
                sbCond.ToPlanesSet = sbCond.xyzTo is not null;
            }

            sbWiz.Conditions.Clear();
            sbWiz.Conditions.Add(sbCond);

            string optErr = string.Empty;
            OptionTools.SaveScopeBoxOption(
                ctx.Doc,
                sbWiz,
                ref optErr);

            // The geometry is already committed at this point, so a save failure is reported
            // through ErrorMessage, which makes PlaceQuadrant return false.
            if (!string.IsNullOrEmpty(optErr))
            {
                ctx.ErrorMessage = $"Scope box and elements created, but option data save failed: {optErr}";
                Logger.LogWarning($"{nameof(MasterProjectService)}.{nameof(SaveScopeBoxOptionData)}: {ctx.ErrorMessage}");
            }
            else
            {
                Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(SaveScopeBoxOptionData)}: " +
                               $"Saved ScopeBoxOption Rule='{ctx.RuleCode}' on scope box Id={ctx.NewScopeBox.Id.Value}");
            }
        }

        #endregion

        #region Village Grid Save

        /// <summary>
        /// Save the quadrant placement information to the village grid.
        /// Appends a QuadrantPlacement entry for the primary placement and one
        /// for each copy, so repeated placements in the same quadrant are
        /// tracked and displayed properly.
        /// </summary>
        private static void SaveVillageGridData(MasterProjectContext ctx)
        {
            Logger.LogDebug($"{nameof(MasterProjectService)}.{nameof(SaveVillageGridData)}");

            // Child placements don't occupy a grid quadrant.
            if (ctx.TargetQuadrant is null || ctx.Mode == MasterProjectPlacementMode.AddChildOption)
                return;

            Document doc = ctx.Doc;

            using (var tr = new Transaction(doc, "Master Project: Update village grid data"))
            {
                // No failure preprocessor is attached here, unlike the geometry transactions, and
                // a failure is rolled back and only logged.
                tr.Start();

                try
                {
                    // Load all existing quadrants
                    List<VillageQuadrant> allQuadrants = VillageGridManager.LoadQuadrants(doc);

                    // Find and update the target quadrant, or add if not found
                    int existingIndex = allQuadrants.FindIndex(q => q.Position == ctx.TargetQuadrant.Position);

                    VillageQuadrant updatedQ;
                    if (existingIndex >= 0)
                    {
                        updatedQ = allQuadrants[existingIndex];
                    }
                    else
                    {
                        updatedQ = ctx.TargetQuadrant;
                        allQuadrants.Add(updatedQ);
                    }

                    // If this is the first placement, set the stack direction now
                    if (updatedQ.Placements.Count == 0)
                        updatedQ.StackDirection = ctx.StackDirection;

                    // Positions in WORLD space
                    double placementBaseWorldX = ctx.PlacementBaseX;
                    double placementBaseWorldY = ctx.PlacementBaseY;

                    // Append the primary placement entry (world coords)
                    var primaryPlacement = new QuadrantPlacement();
                    primaryPlacement.RuleCode = ctx.RuleCode;
                    primaryPlacement.DisplayName = ctx.DisplayName;
                    primaryPlacement.CenterX = placementBaseWorldX;
                    primaryPlacement.CenterY = placementBaseWorldY;
                    // Without a scope box id, the entry stores InvalidElementId.
                    primaryPlacement.ScopeBoxId = ctx.NewScopeBoxId ?? ElementId.InvalidElementId;
                    // Index is 0-based and equals the count before the add, so the entries are
                    // numbered in append order.
                    primaryPlacement.Index = updatedQ.Placements.Count;
                    updatedQ.Placements.Add(primaryPlacement);

                    // Append each copy placement entry (world coords); copies are made in NewQuadrantScopeBox mode only
                    for (int copyIndex = 0; ctx.Mode == MasterProjectPlacementMode.NewQuadrantScopeBox && copyIndex < ctx.CopyCount; copyIndex++)
                    {
                        int copyNumber = copyIndex + 1;
                        var copyPlacement = new QuadrantPlacement();

                        // Resolve copy rule — user-entered or auto-generated
                        if (copyIndex < ctx.CopyRuleCodes.Count && !string.IsNullOrEmpty(ctx.CopyRuleCodes[copyIndex]))
                            copyPlacement.RuleCode = ctx.CopyRuleCodes[copyIndex];
                        else
                            copyPlacement.RuleCode = $"{ctx.RuleCode}_COPY{copyNumber}";

                        copyPlacement.DisplayName = $"{ctx.DisplayName} Copy {copyNumber}";

                        // Compute copy offset
                        XYZ copyOffset = ctx.StackDirection.ToVector(copyNumber * ctx.CopyGapFeet);

                        copyPlacement.CenterX = placementBaseWorldX + copyOffset.X;
                        copyPlacement.CenterY = placementBaseWorldY + copyOffset.Y;
                        copyPlacement.Index = updatedQ.Placements.Count;
                        updatedQ.Placements.Add(copyPlacement);
                    }

                    // Save all quadrants back
                    VillageGridManager.SaveQuadrants(doc, allQuadrants);

                    tr.Commit();

                    Logger.LogInfo($"{nameof(MasterProjectService)}.{nameof(SaveVillageGridData)}: " +
                                   $"Quadrant {ctx.TargetQuadrant.Position.ToLabel()} — " +
                                   $"{ctx.TotalPlacementsCreated} placement(s) saved");
                }
                catch (Exception ex)
                {
                    tr.RollBack();
                    Logger.LogWarning($"{nameof(MasterProjectService)}.{nameof(SaveVillageGridData)}: {ex.Message}");
                }
            }
        }

        #endregion
    }
}
