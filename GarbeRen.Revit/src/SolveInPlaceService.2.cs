/*
 * Builds Revit groups from the elements inside option scope boxes, and repairs groups left over
 * from an earlier run. CreateGroupedGeometry walks the scope boxes in the order given. For each
 * box with an applicable condition it works out a plan offset from that condition and an enclosing
 * box, collects the box's free elements per view, and drops those that belong to nested boxes. It
 * then groups the rest inside a SubTransaction: one group per workset in workshared documents,
 * otherwise one model group and one detail group. Group type names come from the scope box name,
 * and new group types left without instances are deleted at the end. RecoverFromStaleSolveState
 * reads the group record kept in extensible storage on the project information element; when a
 * saved group id no longer resolves, it ungroups matching groups, deletes their empty types and
 * clears the record. Both entry points edit the document directly or through SubTransactions, so
 * they must run inside an open Transaction.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.EntityDao;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.SolveInPlace;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

/// <summary>
/// Keeps no mutable state; everything a run builds up lives in the lists the caller hands to
/// CreateGroupedGeometry. ListedCategoryIds is read only by AddPassedElements. IsDetailElement
/// checks its own inline list, so editing the array does not change which elements GetScopeBoxElems
/// exempts from the workset filter.
/// </summary>
public static class SolveInPlaceService
{
    // Categories that are handled separately from ordinary model elements when passing elements to groups.
    private static readonly long[] ListedCategoryIds =
    {
        -2000260L, -2000480L, -2000460L, -2005001L, -2005013L, -2005022L, -2005009L, -2000150L, -2000051L,
        -2000265L, -2000450L, -2005029L, -2005003L, -2005004L, -2002000L, -2005028L, -2009514L
    };

    /// <summary>
    /// Entry point for a grouping run. Each scope box appends to grps, detailGrps, listOfGrps,
    /// Translations and DetailTranslations, and none of them is cleared first. Translations and
    /// listOfGrps stay paired by index, one entry per scope box that produced groups.
    /// DetailTranslations stays paired with detailGrps, one offset per detail group. grps also
    /// receives the detail group in non-workshared documents.
    /// </summary>
    public static void CreateGroupedGeometry(
        Document doc,
        List<ScopeBoxOpt> ScopeBoxOptsSmallToLarge,
        List<OptSel> OptSels,
        List<Group> grps,
        List<Group> detailGrps,
        List<List<ElementId>> listOfGrps,
        List<XYZ> Translations,
        List<XYZ> DetailTranslations,
        bool ThreeD,
        string SolveInPlaceType,
        List<ViewModel> ViewPlans,
        ref string msg,
        List<WorksetPreview> activeWorksets
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(CreateGroupedGeometry)}");

        // Snapshot existing group types BEFORE any group creation.
        // Only types whose Id was NOT in this snapshot are new.
        var preExistingGroupTypeIds = new FilteredElementCollector(doc)
            .OfClass(typeof(GroupType))
            .Select(gt => gt.Id)
            .ToHashSet();

        try
        {
            // Shared by every scope box and view in the run. AddPassedElements appends each model
            // element id passed towards a group, so ids build up across the whole loop rather than
            // per box.
            var SelElemIds = new List<ElementId>();
            // Read before any scope box is processed, because ProcessWorksetGroups switches the
            // active workset with SetActiveWorksetId for each workset it groups.
            var activeWorksetId = doc.GetWorksetTable()
                .GetActiveWorksetId();

            WorkSetSaves.SaveActiveWorksetId(activeWorksetId);

            // Order matters: GetScopeBoxElems skips elements that already have a GroupId. An
            // element reached by two boxes is therefore grouped only by the first one processed,
            // and later boxes log it as already grouped.
            foreach (var sbo in ScopeBoxOptsSmallToLarge)
                ProcessScopeBoxForGrouping(doc,
                    sbo,
                    ScopeBoxOptsSmallToLarge,
                    OptSels,
                    grps,
                    detailGrps,
                    listOfGrps,
                    Translations,
                    DetailTranslations,
                    ThreeD,
                    SolveInPlaceType,
                    ViewPlans,
                    ref msg,
                    activeWorksets,
                    SelElemIds
                );

            // Safety net: remove any GroupType entries that were created during this run
            // but ended up without any instances.
            CleanupOrphanedNewGroupTypes(doc, preExistingGroupTypeIds, grps, detailGrps);
        }
        catch (Exception ex)
        {
            // Best-effort cleanup so a project that throws mid-run doesn't leave
            // orphaned group types behind.
            try { CleanupOrphanedNewGroupTypes(doc, preExistingGroupTypeIds, grps, detailGrps); }
            catch (Exception cleanupEx) { Logger.LogWarning(cleanupEx); }

            // Reached for failures outside the per-view grouping. GroupElems catches its own
            // group-creation errors and reports them with a message box, so those never arrive
            // here.
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("creating Group");
            Logger.LogError(nameof(CreateGroupedGeometry), ex);
        }
    }

    /// <summary>
    /// Handles one scope box. Only the first applicable condition is used. The box is skipped when
    /// its scope box element is no longer valid, when no condition applies for this solve type, or
    /// when that condition lacks a from or to point. Groups made for every processed view are
    /// collected in one concatList.
    /// </summary>
    private static void ProcessScopeBoxForGrouping(
        Document doc,
        ScopeBoxOpt sbo,
        List<ScopeBoxOpt> ScopeBoxOptsSmallToLarge,
        List<OptSel> OptSels,
        List<Group> grps,
        List<Group> detailGrps,
        List<List<ElementId>> listOfGrps,
        List<XYZ> Translations,
        List<XYZ> DetailTranslations,
        bool ThreeD,
        string SolveInPlaceType,
        List<ViewModel> ViewPlans,
        ref string msg,
        List<WorksetPreview> activeWorksets,
        List<ElementId> SelElemIds
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(ProcessScopeBoxForGrouping)}");

        if (!sbo.ScopeBox.IsValidObject)
            return;

        // Collect the scope box conditions that apply for this solve type
        var conditions = GetScopeBoxTrueConditions(sbo, OptSels, SolveInPlaceType);

        if (conditions.Count < 1)
            return;

        var sboc = conditions[0];
        // Returns either the first condition of the largest enclosing scope box, when all four of
        // its planes are set, or sboc itself. The cast is needed because GetParentScopeBox is
        // typed as object.
        var parentSbo = (ScopeBoxOptCond)GetParentScopeBox(sbo, ScopeBoxOptsSmallToLarge, sboc);

        if (ReferenceEquals(sboc.xyzFrom, null) || ReferenceEquals(sboc.xyzTo, null))
            return;

        // Plan-only offset from this box's from point to the parent condition's to point; Z is
        // forced to 0. Example: parent xyzTo (120, 40, 10) and sboc.xyzFrom (20, 15, 0) give (100,
        // 25, 0). With no enclosing box the parent is sboc, so the offset is its own to point
        // minus its from point.
        var xyzTrans = new XYZ(parentSbo.xyzTo.X - sboc.xyzFrom.X, parentSbo.xyzTo.Y - sboc.xyzFrom.Y, 0);
        // Receives the id of every group made for this box across all processed views. It is added
        // to listOfGrps only when non-empty, together with xyzTrans at the same index in
        // Translations.
        var concatList = new List<ElementId>();
        // A null ViewPlans means only the active view is processed.
        var viewModelPlans = ViewPlans ?? new List<ViewModel>() { new(doc.ActiveView) };

        // A child must lie strictly inside this box on all four plan edges, so a box sharing an
        // edge is not a child. Example: this box spans X 0..100 and Y 0..50; a box at X 10..90, Y
        // 5..45 is a child, and one at X 0..90 is not.
        var childScopeBoxes = ScopeBoxOptsSmallToLarge
            .Where(child => child.bb != null
                            && sbo.bb != null
                            && child.ScopeBox.Id != sbo.ScopeBox.Id
                            && child.bb.Min.X > sbo.bb.Min.X
                            && child.bb.Min.Y > sbo.bb.Min.Y
                            && child.bb.Max.X < sbo.bb.Max.X
                            && child.bb.Max.Y < sbo.bb.Max.Y
            )
            .ToList();

        foreach (var vp in viewModelPlans)
        {
            ProcessViewForGrouping(doc,
                sbo,
                grps,
                detailGrps,
                DetailTranslations,
                xyzTrans,
                ref msg,
                activeWorksets,
                SelElemIds,
                vp,
                ThreeD,
                concatList,
                childScopeBoxes
            );

            // In 3D mode only the first view in the list is processed, since the 3D branch of
            // AddPassedElements does not depend on the view.
            if (ThreeD)
            {
                break;
            }
        }

        if (concatList.Count > 0)
        {
            Translations.Add(xyzTrans);
            listOfGrps.Add(concatList);
        }
    }

    /// <summary>
    /// Selects conditions by solve type. The preview type keeps those whose Rule passes
    /// OptionRule.SolveRule against OptSels, and the partial type keeps all of them. Any other
    /// string returns an empty list, which makes the caller skip the box. The comparisons are exact
    /// and case-sensitive.
    /// </summary>
    private static List<ScopeBoxOptCond> GetScopeBoxTrueConditions(
        ScopeBoxOpt sbo,
        List<OptSel> OptSels,
        string SolveInPlaceType
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(GetScopeBoxTrueConditions)}");

        switch (SolveInPlaceType)
        {
            case "Solve In Place Preview":
                return sbo.Conditions.Where(sbocTmp => OptionRule.SolveRule(OptSels, sbocTmp.Rule)).ToList();
            case "Solve In Place Partial":
                return sbo.Conditions.Select(sbocTmp => sbocTmp).ToList();
            default:
                return new List<ScopeBoxOptCond>();
        }
    }

    /// <summary>
    /// Collects one view's elements for a scope box, removes those that nested child boxes hold,
    /// and groups what is left. No SubTransaction is opened when both lists end up empty.
    /// </summary>
    private static void ProcessViewForGrouping(
        Document doc,
        ScopeBoxOpt sbo,
        List<Group> grps,
        List<Group> detailGrps,
        List<XYZ> DetailTranslations,
        XYZ xyzTrans,
        ref string msg,
        List<WorksetPreview> activeWorksets,
        List<ElementId> SelElemIds,
        ViewModel vp,
        bool ThreeD,
        List<ElementId> concatList,
        List<ScopeBoxOpt> childScopeBoxes
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(ProcessViewForGrouping)}");

        var MoveElemIds = new List<ElementId>();
        var DetailElemIds = new List<ElementId>();
        // GetScopeBoxElems registers each passed element through AddWorkSetIDs.
        // ProcessWorksetGroups then walks ListOfElems to decide which worksets get a group.
        var wss = new WorkSetSaves();

        GetScopeBoxElems(doc, sbo, activeWorksets, ThreeD, DetailElemIds, vp, MoveElemIds, SelElemIds, wss);

        // Remove elements that belong to nested child scope boxes so no element gets passed twice
        if (childScopeBoxes.Count > 0)
        {
            // Child ids come from each child box's full Elems list, not from what the child would
            // actually pass. An element inside a child box is therefore removed here even if the
            // child itself skips it, for example because it is pinned.
            var childElemIdSet = new System.Collections.Generic.HashSet<ElementId>();
            foreach (var child in childScopeBoxes)
            {
                foreach (var elem in child.Elems)
                {
                    if (elem != null && elem.IsValidObject)
                        childElemIdSet.Add(elem.Id);
                }
            }

            MoveElemIds.RemoveAll(id => childElemIdSet.Contains(id));
            DetailElemIds.RemoveAll(id => childElemIdSet.Contains(id));
        }

        if ((MoveElemIds.Count > 0) || (DetailElemIds.Count > 0))
        {
            // Group creation, and the renames or deletes of clashing group types, commit together.
            // GroupElems catches its own exceptions, so this SubTransaction is still committed
            // after a failed group.
            using (var gsTrans = new SubTransaction(doc))
            {
                gsTrans.Start();
                GroupElems(doc,
                    MoveElemIds,
                    DetailElemIds,
                    wss,
                    sbo,
                    concatList,
                    grps,
                    detailGrps,
                    DetailTranslations,
                    xyzTrans,
                    msg
                );
                gsTrans.Commit();
            }
        }
    }

    /// <summary>
    /// Creates the groups for one scope box and view. Any i other than 0 returns at once, so in
    /// this code CreateDetailGroup is reached only with i equal to 0. Exceptions become a message
    /// box plus a log entry and are not rethrown to the caller.
    /// </summary>
    private static void GroupElems(
        Document doc,
        List<ElementId> MoveElemIds,
        List<ElementId> DetailElemIds,
        WorkSetSaves wss,
        ScopeBoxOpt sbo,
        List<ElementId> concatList,
        List<Group> grps,
        List<Group> detailGrps,
        List<XYZ> DetailTranslations,
        XYZ xyzTrans,
        string msg,
        int i = 0
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(GroupElems)}");

        Group? group = null;
        Group? detailGroup = null;
        // Set around CreateDetailGroup so the general handler knows whether the detail list or the
        // model list was being grouped when the failure happened. If CreateDetailGroup throws, the
        // reset after it is skipped and the flag stays true.
        var isDetailGroup = false;

        try
        {
            if (i != 0) return;

            if (doc.IsWorkshared)
            {
                // One model group per workset. Per-workset creation errors are logged inside
                // ProcessWorksetGroups and do not reach the handlers below.
                grps.AddRange(ProcessWorksetGroups(doc, MoveElemIds, wss, sbo, xyzTrans, concatList));

                var wsDetailGrps = ProcessWorksetGroups(
                    doc,
                    DetailElemIds,
                    wss,
                    sbo,
                    xyzTrans,
                    concatList,
                    true
                );
                detailGrps.AddRange(wsDetailGrps);
                // One xyzTrans per detail group keeps DetailTranslations index-aligned with
                // detailGrps.
                DetailTranslations.AddRange(wsDetailGrps.Select(_ => xyzTrans));
            }
            else
            {
                // Create model group
                group = CreateNonWorksharedGroup(doc, MoveElemIds, sbo);

                // Create detail group
                isDetailGroup = true;
                detailGroup = CreateDetailGroup(doc, DetailElemIds, sbo, i);
                isDetailGroup = false;
            }

            // Add the created (non-workshared) groups to their lists.
            // Workshared groups are already added via ProcessWorksetGroups above.
            if (!doc.IsWorkshared)
                AddGroupToLists(group, detailGroup, concatList, grps, detailGrps, DetailTranslations, xyzTrans);
        }
        catch (ArgumentException argEx)
        {
            // An ArgumentException is treated as a clash on the group type name and gets a fixed
            // message naming the scope box. This handler has to come before the general one,
            // because ArgumentException is also an Exception.
            msg = "Unable to create Group. Please check to see if you have any groups in the project by the name " +
                  sbo.ScopeBox.Name;

            MessageBox.Show(msg, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(GroupElems)}: " +
                              $"Duplicate GroupType name for scope box '{sbo.ScopeBox.Name}'. " +
                              $"MoveElemIds: {FormatElementIdSummary(MoveElemIds)}. " +
                              $"DetailElemIds: {FormatElementIdSummary(DetailElemIds)}. " +
                              $"Error: {argEx.Message}");
        }
        catch (Exception ex)
        {
            // Runs the per-element probe in BuildGroupFailureMessage over whichever list was being
            // grouped, chosen by isDetailGroup. The workshared branch never sets the flag, so
            // there the model ids are probed.
            msg = BuildGroupFailureMessage(doc, sbo, isDetailGroup ? DetailElemIds : MoveElemIds, isDetailGroup);

            MessageBox.Show(msg, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(GroupElems)}: " +
                              $"Failed for scope box '{sbo.ScopeBox.Name}'. " +
                              $"MoveElemIds: {FormatElementIdSummary(MoveElemIds)}. " +
                              $"DetailElemIds: {FormatElementIdSummary(DetailElemIds)}. " +
                              $"Error: {ex.GetType().FullName}: {ex.Message}");
        }
    }

    /// <summary>
    /// Makes one group per workset among the given ids, visiting worksets in the order their
    /// elements appear in wss.ListOfElems. Each workset is made active before NewGroup, so the new
    /// group is created on it, and the document stays switched after the method returns. The same
    /// wss serves both the model call and the detail call, and only groups created here are
    /// returned.
    /// </summary>
    private static List<Group> ProcessWorksetGroups(
        Document doc,
        List<ElementId> MoveElemIds,
        WorkSetSaves wss,
        ScopeBoxOpt sbo,
        XYZ xyzTrans,
        List<ElementId> concatList,
        bool isDetailWorksetGroup = false
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(ProcessWorksetGroups)}");

        var groups = new List<Group>();

        // Empty input returns an empty list without touching the active workset.
        if (!MoveElemIds.Any())
            return groups;

        var uniqueWorksetIds = new List<WorksetId>();

        foreach (var elem in wss.ListOfElems)
        {
            var ws = new WorksetId(elem.WorksetId.IntegerValue);

            // A workset is marked done only after its group is created. If creation fails, a later
            // element on the same workset triggers another attempt with the same ids.
            if (uniqueWorksetIds.Contains(ws))
                continue;

            doc.GetWorksetTable().SetActiveWorksetId(ws);

            // Picks the ids on this workset from the ids passed in. Worksets that hold none of
            // them are skipped, which is how the detail call passes over worksets that contain
            // only model elements.
            var currentElemIds = MoveElemIds.Where(id => doc.GetElement(id).WorksetId == ws).ToList();

            if (currentElemIds.Count == 0)
                continue;

            // Filter out element IDs that no longer map to a live element.
            currentElemIds = FilterValidElementIds(doc, currentElemIds);
            if (currentElemIds.Count == 0)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(ProcessWorksetGroups)}: " +
                                  $"All elements invalidated for workset {ws.IntegerValue} in scope box '{sbo.ScopeBox.Name}'.");
                continue;
            }

            try
            {
                string name;
                // The name appends the workset id's text in parentheses, with "(Details)" placed
                // before it for detail groups. For a scope box "SB1" the model name is "SB1(" +
                // ws.ToString() + ")", given a numeric suffix if that name is taken.
                if (isDetailWorksetGroup)
                    name = GetUniqueGroupTypeName(doc, sbo.ScopeBox.Name + "(Details)(" + ws.ToString() + ")");
                else
                    name = GetUniqueGroupTypeName(doc, sbo.ScopeBox.Name + "(" + ws.ToString() + ")");

                EnsureGroupTypeNameAvailable(doc, name);
                var group = doc.Create.NewGroup(currentElemIds);

                // Both branches record the group id in concatList. A detail group goes into groups
                // through the detailGrps slot; a model group goes into groups through the grps
                // slot. The other lists passed here are throwaways, and GroupElems adds the detail
                // translations itself.
                if (isDetailWorksetGroup)
                {
                    group.GroupType.Name = name;
                    AddGroupToLists(null, group, concatList, new List<Group>(), groups, new List<XYZ>(), xyzTrans);
                }
                else
                {
                    group.GroupType.Name = name;
                    AddGroupToLists(group, null, concatList, groups, new List<Group>(), new List<XYZ>(), xyzTrans);
                }

                uniqueWorksetIds.Add(ws);
            }
            catch (Exception wsEx)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(ProcessWorksetGroups)}: " +
                                  $"Failed to create group for workset {ws.IntegerValue} " +
                                  $"in scope box '{sbo.ScopeBox.Name}'. " +
                                  $"Elements: {FormatElementIdSummary(currentElemIds)}. " +
                                  $"Error: {wsEx.Message}");
            }
        }

        return groups;
    }

    /// <summary>
    /// Returns a GroupType name that doesn't collide with any existing GroupType in the
    /// document, appending " 2", " 3", ... to the base name when needed.
    /// </summary>
    private static string GetUniqueGroupTypeName(Document doc, string baseName)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(GetUniqueGroupTypeName)}: Resolving unique name for '{baseName}'");

        // The set is read once per call, so a type created after this point is not in it. Example:
        // with "SB1" and "SB1 2" present, base "SB1" yields "SB1 3". The loop always ends because
        // the set is finite.
        var existingNames = new FilteredElementCollector(doc)
            .OfClass(typeof(GroupType))
            .Select(gt => gt.Name)
            .ToHashSet();

        if (!existingNames.Contains(baseName))
            return baseName;

        for (var suffix = 2;; suffix++)
        {
            var candidate = $"{baseName} {suffix}";
            if (!existingNames.Contains(candidate))
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(GetUniqueGroupTypeName)}: " +
                                  $"Name '{baseName}' already exists — using '{candidate}'.");
                return candidate;
            }
        }
    }

    /// <summary>
    /// If a GroupType with the desired name already exists, deletes it when it has no
    /// live instances, or otherwise renames it, so the desired name is free before NewGroup.
    /// </summary>
    private static void EnsureGroupTypeNameAvailable(Document doc, string desiredName)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(EnsureGroupTypeNameAvailable)}: Checking '{desiredName}'");

        // Exact ordinal match on the name; only the first valid matching type is handled.
        var existingType = new FilteredElementCollector(doc)
            .OfClass(typeof(GroupType))
            .Cast<GroupType>()
            .FirstOrDefault(gt => gt != null && ((Element)gt).IsValidObject && string.Compare(((Element)gt).Name, desiredName, StringComparison.Ordinal) == 0);

        if (existingType is null)
            return;

        // Scans every group instance in the document for one that uses this type.
        var hasLiveInstances = new FilteredElementCollector(doc)
            .OfClass(typeof(Group))
            .Cast<Group>()
            .Any(g => g != null && ((Element)g).IsValidObject && g.GroupType != null && ((Element)g.GroupType).Id == existingType.Id);

        // Delete and rename failures are only logged. The later rename of the new group type to
        // desiredName can then still throw, and the caller's handler catches it.
        if (!hasLiveInstances)
        {
            try
            {
                doc.Delete(existingType.Id);
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(EnsureGroupTypeNameAvailable)}: " +
                                  $"Deleted orphaned GroupType '{desiredName}' (Id={existingType.Id.Value}).");
            }
            catch (Exception deleteEx)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(EnsureGroupTypeNameAvailable)}: " +
                                  $"Could not delete GroupType '{desiredName}'. Error: {deleteEx.Message}");
            }
        }
        else
        {
            // Live instances exist: rename the existing type with an "_old" suffix so the desired name is free.
            var renamed = GetUniqueGroupTypeName(doc, desiredName + "_old");
            // Example: a type "SB1" that still has instances becomes "SB1_old", or "SB1_old 2"
            // when "SB1_old" is taken as well.
            try
            {
                existingType.Name = renamed;
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(EnsureGroupTypeNameAvailable)}: " +
                                  $"Renamed conflicting GroupType '{desiredName}' to '{renamed}'.");
            }
            catch (Exception renameEx)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(EnsureGroupTypeNameAvailable)}: " +
                                  $"Could not rename GroupType '{desiredName}'. Error: {renameEx.Message}");
            }
        }
    }

    /// <summary>
    /// Builds the log form of an id list. Example: 13 ids with maxIds 10 give "Count=13 [" followed
    /// by the first ten values and ", ... (3 more)]". Null or empty input gives "(empty)".
    /// </summary>
    private static string FormatElementIdSummary(List<ElementId> elementIds, int maxIds = 10)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(FormatElementIdSummary)}");

        if (elementIds is null || elementIds.Count == 0)
            return "(empty)";

        var ids = string.Join(", ", elementIds.Take(maxIds).Select(id => id.Value.ToString()));

        if (elementIds.Count > maxIds)
            ids += $", ... ({elementIds.Count - maxIds} more)";

        return $"Count={elementIds.Count} [{ids}]";
    }

    /// <summary>
    /// Builds a user-friendly message for a group creation failure. Runs the
    /// per-element diagnostic so the user can see WHICH elements Revit couldn't
    /// group, and points them to Manage → Select by ID to inspect those elements in the model.
    /// </summary>
    private static string BuildGroupFailureMessage(Document doc, ScopeBoxOpt sbo, List<ElementId> elementIds, bool isDetailGroup)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(BuildGroupFailureMessage)}");

        var kind = isDetailGroup ? "detail" : "model";
        var unableMessage = $"Unable to create the {kind} group for scope box '{sbo.ScopeBox.Name}'.";

        // The probe runs after the failed grouping. An empty result, including the one returned
        // when the probe itself fails, falls back to the generic text listing up to 20 of all the
        // ids.
        var badElements = FindUngroupableElements(doc, elementIds);
        if (badElements.Count == 0)
        {
            return unableMessage + "\r\n\r\n" +
                   "Revit could not group the elements in this scope box together. " +
                   "Please check these elements with Manage > Select by ID:\r\n" +
                   FormatElementIdsForUser(elementIds);
        }

        // Shows up to 20 offenders as id and category name, or the .NET type name when the element
        // has no category. Example: 25 offenders give 20 lines plus "... and 5 more". The log line
        // below lists all of them.
        var elementLines = badElements.Take(20)
            .Select(e => $"  • {e.Id.Value} — {e.Category?.Name ?? e.GetType().Name}")
            .ToList();

        if (badElements.Count > 20)
            elementLines.Add($"  ... and {badElements.Count - 20} more");

        Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(BuildGroupFailureMessage)}: " +
                          $"Ungroupable elements in scope box '{sbo.ScopeBox.Name}': " +
                          string.Join(", ", badElements.Select(e => e.Id.Value.ToString())));

        return unableMessage + "\r\n\r\n" +
               "Revit could not group these elements:\r\n" +
               string.Join("\r\n", elementLines) + "\r\n\r\n" +
               "Please check them with Manage > Select by ID. They may reference or be hosted by " +
               "elements that are not in this group (for example, a dimension or tag attached to an " +
               "element outside the scope box).";
    }

    /// <summary>
    /// Runs a per-element NewGroup probe inside a rolled-back SubTransaction and
    /// returns the elements that Revit refuses to group. Diagnostic only — does
    /// not affect the real grouping result.
    /// </summary>
    private static List<Element> FindUngroupableElements(Document doc, List<ElementId> elementIds)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(FindUngroupableElements)}");

        if (elementIds is null)
            return new List<Element>();

        var ungroupable = new List<Element>();

        try
        {
            // Stale ids are dropped first, so GetElement in the catch returns a live element.
            foreach (var id in FilterValidElementIds(doc, elementIds))
            {
                // Each probe gets its own SubTransaction, which is disposed at the end of the
                // iteration.
                using var st = new SubTransaction(doc);
                st.Start();

                try
                {
                    // A single-element group exposes an element that cannot be grouped on its own.
                    // Elements that fail only in combination with others pass this test and are
                    // not reported.
                    doc.Create.NewGroup(new List<ElementId> { id });
                }
                catch (Exception)
                {
                    ungroupable.Add(doc.GetElement(id));
                }
                finally
                {
                    // Never committed: both a successful probe and a failed one are rolled back,
                    // leaving the document as it was.
                    if (st.GetStatus() == TransactionStatus.Started)
                        st.RollBack();
                }
            }
        }
        catch (Exception diagEx)
        {
            // A failure outside a single probe discards everything found so far and returns an
            // empty list.
            Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(FindUngroupableElements)}: " +
                              $"Probe failed. Error: {diagEx.Message}");
            return new List<Element>();
        }

        return ungroupable;
    }

    /// <summary>
    /// User-facing companion to FormatElementIdSummary — lists up to maxIds element
    /// IDs for the failure message shown to the user.
    /// </summary>
    private static string FormatElementIdsForUser(List<ElementId> elementIds, int maxIds = 20)
    {
        // Example: 23 ids give the first 20, comma separated, followed by " ... and 3 more".
        // Unlike the log form there is no Count prefix and no brackets.
        if (elementIds is null || elementIds.Count == 0)
            return "(none)";

        var ids = string.Join(", ", elementIds.Take(maxIds).Select(id => id.Value.ToString()));

        if (elementIds.Count > maxIds)
            ids += $" ... and {elementIds.Count - maxIds} more";

        return ids;
    }

    /// <summary>
    /// Keeps the input order and drops each id whose element is missing or no longer valid, logging
    /// each one dropped. Duplicate ids pass through unchanged.
    /// </summary>
    private static List<ElementId> FilterValidElementIds(Document doc, List<ElementId> elementIds)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(FilterValidElementIds)}");

        // Verify each ID against the live element table.
        var valid = new List<ElementId>(elementIds.Count);
        foreach (var id in elementIds)
        {
            var liveElement = doc.GetElement(id);
            if (liveElement != null && liveElement.IsValidObject)
                valid.Add(id);
            else
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(FilterValidElementIds)}: " +
                                  $"Dropping stale element ID {id.Value}.");
            }
        }
        return valid;
    }

    /// <summary>
    /// Returns null without creating anything when the list is empty or every id is stale.
    /// Otherwise it groups the live ids and renames the new type to the scope box name, made
    /// unique. NewGroup and the rename can throw; GroupElems handles that.
    /// </summary>
    private static Group? CreateNonWorksharedGroup(
        Document doc,
        List<ElementId> MoveElemIds,
        ScopeBoxOpt sbo
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(CreateNonWorksharedGroup)}");

        if (MoveElemIds.Count == 0)
            return null;

        var movableIds = FilterValidElementIds(doc, MoveElemIds);
        if (movableIds.Count == 0)
        {
            Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(CreateNonWorksharedGroup)}: " +
                              $"All elements invalidated before NewGroup for scope box '{sbo.ScopeBox.Name}'.");
            return null;
        }

        var groupName = GetUniqueGroupTypeName(doc, sbo.ScopeBox.Name);
        EnsureGroupTypeNameAvailable(doc, groupName);
        var group = doc.Create.NewGroup(movableIds);
        group.GroupType.Name = groupName;

        return group;
    }

    /// <summary>
    /// Same steps as CreateNonWorksharedGroup, for the detail ids. The type name is the scope box
    /// name, then "(Details)", then i, for example "SB1(Details)0", made unique if taken.
    /// </summary>
    private static Group? CreateDetailGroup(
        Document doc,
        List<ElementId> DetailElemIds,
        ScopeBoxOpt sbo,
        int i
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(CreateDetailGroup)}");

        if (DetailElemIds.Count == 0)
            return null;

        var detailIds = FilterValidElementIds(doc, DetailElemIds);
        if (detailIds.Count == 0)
        {
            Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(CreateDetailGroup)}: " +
                              $"All elements invalidated before NewGroup for scope box '{sbo.ScopeBox.Name}'.");
            return null;
        }

        var detailGroupName = GetUniqueGroupTypeName(doc, sbo.ScopeBox.Name + "(Details)" + Conversions.ToString(i));
        EnsureGroupTypeNameAvailable(doc, detailGroupName);
        var detailGroup = doc.Create.NewGroup(detailIds);
        detailGroup.GroupType.Name = detailGroupName;

        return detailGroup;
    }

    /// <summary>
    /// Null groups are skipped. A detail group is added to grps as well as detailGrps, and each
    /// detail group adds xyzTrans to DetailTranslations so that list stays aligned with detailGrps.
    /// concatList gets the id of every group added.
    /// </summary>
    private static void AddGroupToLists(
        Group? group,
        Group? detailGroup,
        List<ElementId> concatList,
        List<Group> grps,
        List<Group> detailGrps,
        List<XYZ> DetailTranslations,
        XYZ xyzTrans
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(AddGroupToLists)}");

        if (!ReferenceEquals(group, null))
        {
            concatList.Add(group.Id);
            grps.Add(group);
        }

        if (!ReferenceEquals(detailGroup, null))
        {
            concatList.Add(detailGroup.Id);
            grps.Add(detailGroup);
            detailGrps.Add(detailGroup);
            DetailTranslations.Add(xyzTrans);
        }
    }

    /// <summary>
    /// Runs each time GetScopeBoxElems is called, so once per processed view of a scope box. Planes
    /// already unlocked by an earlier view are processed again.
    /// </summary>
    private static void UnlockElements(Document doc, ScopeBoxOpt sbo)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UnlockElements)}");

        // PreviewService records the lock state of the unlocked elements
        var dimensionLockService = new PreviewService();
        // Only elements that IsReferencePlane accepts are handled: ReferencePlane objects and
        // elements in OST_CLines.
        var elementIds = sbo.Elems.Where(e => e != null && e.IsValidObject && IsReferencePlane(e)).Select(e => e.Id).ToList();

        if (elementIds.Count > 0)
        {
            // Remove the constraints touching each reference plane, unlock the dimensions referencing it
            // and record the reference plane as unlocked
            foreach (var id in elementIds)
            {
                RemoveLocksTouchingReferencePlane(doc, id);
                UnlockDimensionsReferencingRP(doc, id, false);
                dimensionLockService.LockElement(id, false);
            }
            // Regenerate because the document has changed
            doc.Regenerate();
        }
    }

    /// <summary>
    /// Sorts the scope box's elements into MoveElemIds and DetailElemIds for one view, after
    /// unlocking its reference planes. An element is passed only when it is valid, not pinned, has
    /// no super component, has a category other than -2000301, and is not already in a group. In
    /// workshared documents a non-detail element also needs its workset in activeWorksets. Elements
    /// that fail the other tests are dropped without a log entry.
    /// </summary>
    private static void GetScopeBoxElems(
        Document doc,
        ScopeBoxOpt sbo,
        List<WorksetPreview> activeWorksets,
        bool ThreeD,
        List<ElementId> DetailElemIds,
        ViewModel vp,
        List<ElementId> MoveElemIds,
        List<ElementId> SelElemIds,
        WorkSetSaves wss
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(GetScopeBoxElems)}");

        // Unlock the reference planes in the scope box
        UnlockElements(doc, sbo);

        foreach (Element sbElem in sbo.Elems)
        {
            if (ReferenceEquals(sbElem, null) || !sbElem.IsValidObject)
                continue;

            // Detail elements skip the workset filter, so they pass whatever workset they sit on.
            // Elements without a category skip this block but are rejected by the next test.
            if (!ReferenceEquals(sbElem.Category, null) && Conversions.ToBoolean(IsDetailElement(sbElem)) == false)
            {
                if (doc.IsWorkshared)
                {
                    var wsF = activeWorksets.Where(w => w.Id == sbElem.WorksetId);

                    if (wsF.Count().Equals(0))
                        continue;
                }
            }

            // The GroupId test keeps NewGroup from receiving elements that are already grouped,
            // including elements grouped by an earlier scope box in this run.
            if (sbElem.IsValidObject && !sbElem.Pinned && ProjectTools.GetSuperComponent(sbElem) is null
                && !ReferenceEquals(sbElem.Category, null) && sbElem.Category.Id.Value != -2000301 && sbElem.GroupId == ElementId.InvalidElementId)
            {
                AddPassedElements(ThreeD, sbElem, DetailElemIds, vp.View.Id, MoveElemIds, SelElemIds);
                wss.AddWorkSetIDs(sbElem);
            }
            else if (sbElem.IsValidObject && sbElem.GroupId != ElementId.InvalidElementId)
            {
                // Element is already a member of a group; it is skipped so NewGroup is
                // not called with a mix of grouped and ungrouped elements.
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(GetScopeBoxElems)}: " +
                                  $"Skipping element {sbElem.Id} ({sbElem.GetType().Name}) in scope box '{sbo.ScopeBox.Name}' — " +
                                  $"already in group {sbElem.GroupId}.");
            }
        }
    }

    /// <summary>
    /// Deletes the constraint elements that depend on the plane, in a SubTransaction of their own.
    /// </summary>
    private static void RemoveLocksTouchingReferencePlane(Document doc, ElementId rpId)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(RemoveLocksTouchingReferencePlane)}");

        using (SubTransaction trans = new SubTransaction(doc))
        {
            trans.Start();

            // Elements that IsReferencePlane accepts by category alone are not ReferencePlane
            // objects and leave here. The using block then disposes the started SubTransaction
            // without committing it.
            if (doc.GetElement(rpId) is not ReferencePlane rp)
                return;

            var e = new ElementCategoryFilter(BuiltInCategory.OST_Constraints);
            var depElements = rp.GetDependentElements(e);

            // A failed delete is logged and the SubTransaction is still committed, so the unlock
            // goes on to the dimensions.
            try
            {
                if (depElements != null && depElements.Count > 0)
                    doc.Delete(depElements);
            }
            catch (Exception)
            {
                Logger.LogWarning($"{nameof(SolveTools)}.{nameof(RemoveLocksTouchingReferencePlane)}: " +
                                  $"Exception occurred while deleting constraints referencing RP {rpId.Value}.");
            }

            trans.Commit();
        }
    }

    /// <summary>
    /// Visits every dimension instance in the document for each plane, so the cost grows with
    /// planes times dimensions. HasReferencePlane receives a null stable string, so only a
    /// reference whose ElementId equals rpId counts.
    /// </summary>
    private static void UnlockDimensionsReferencingRP(Document doc, ElementId rpId, bool @lock)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UnlockDimensionsReferencingRP)}");

        using (var trans = new SubTransaction(doc))
        {
            trans.Start();

            var dims = new FilteredElementCollector(doc)
                .OfClass(typeof(Dimension))
                .WhereElementIsNotElementType()
                .ToElements().Cast<Dimension>();

            foreach (var d in dims)
            {
                object hasReferencePlane = HasReferencePlane(doc, d, rpId, null);

                // Only override locking for dimensions referencing the RP
                if (Conversions.ToBoolean(hasReferencePlane))
                    ToggleLock(d, @lock);
            }

            trans.Commit();
        }
    }

    private static void ToggleLock(Dimension d, bool @lock)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ToggleLock)}");

        // PreviewService records the lock state of the changed elements
        var dimensionLockService = new PreviewService();

        if (d.NumberOfSegments > 0)
        {
            foreach (object seg in d.Segments)
            {
                if (Conversions.ToBoolean(NewLateBinding.LateGet(seg, null, "IsLocked", new object[0], null, null, null)))
                {
                    NewLateBinding.LateSet(seg, null, "IsLocked", new object[] { @lock }, null, null);
                    dimensionLockService.LockElement((ElementId)NewLateBinding.LateGet(seg, null, "Id", new object[0], null, null, null), @lock);
                }
            }
        }
        else if (d.IsLocked != @lock)
        {
            d.IsLocked = @lock;
            dimensionLockService.LockElement(d.Id, @lock);
        }
    }

    /// <summary>
    /// Decides where one element goes. In 2D, an annotation or listed-category element owned by
    /// this view goes to DetailElemIds; one owned by another view is dropped; any other model
    /// element goes to MoveElemIds and SelElemIds. In 3D, listed and annotation elements are
    /// dropped, so DetailElemIds stays empty. Category -2006000 is never passed. Category must not
    /// be null.
    /// </summary>
    private static void AddPassedElements(bool ThreeD, Element elem, List<ElementId> DetailElemIds, ElementId vpId, List<ElementId> MoveElemIds, List<ElementId> SelElemIds)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(AddPassedElements)}");

        var bic = (long)elem.Category.BuiltInCategory;
        var isListedOrAnnotation = ListedCategoryIds.Contains(bic) || elem.Category.CategoryType == CategoryType.Annotation;

        if (ThreeD == false)
        {
            if (bic == -2006000L)
            {
                // Scope boxes are not passed in 2D
            }
            else if (isListedOrAnnotation)
            {
                // Only the elements owned by this view go into the detail group
                if (elem.OwnerViewId == vpId)
                    DetailElemIds.Add(elem.Id);
            }
            else
            {
                MoveElemIds.Add(elem.Id);
                SelElemIds.Add(elem.Id);
            }
        }
        else if (bic != -2006000L && !isListedOrAnnotation)
        {
            MoveElemIds.Add(elem.Id);
            SelElemIds.Add(elem.Id);
        }
    }

    /// <summary>
    /// Returns a boxed bool that callers convert with Conversions.ToBoolean, and Category must not
    /// be null. Its id list overlaps ListedCategoryIds but is kept separately: it also contains
    /// -2006000 and lacks the last three ids of that array.
    /// </summary>
    private static object IsDetailElement(Element elem)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(IsDetailElement)}");

        if (
            (long)elem.Category.BuiltInCategory == -2006000L ||
            (long)elem.Category.BuiltInCategory == -2000260L ||
            (long)elem.Category.BuiltInCategory == -2000480L ||
            (long)elem.Category.BuiltInCategory == -2000460L ||
            (long)elem.Category.BuiltInCategory == -2005001L ||
            (long)elem.Category.BuiltInCategory == -2005013L ||
            (long)elem.Category.BuiltInCategory == -2005022L ||
            (long)elem.Category.BuiltInCategory == -2005009L ||
            (long)elem.Category.BuiltInCategory == -2000150L ||
            (long)elem.Category.BuiltInCategory == -2000051L ||
            (long)elem.Category.BuiltInCategory == -2000265L ||
            (long)elem.Category.BuiltInCategory == -2000450L ||
            (long)elem.Category.BuiltInCategory == -2005029L ||
            (long)elem.Category.BuiltInCategory == -2005003L ||
            (long)elem.Category.BuiltInCategory == -2005004L ||
            elem.Category.CategoryType == CategoryType.Annotation
        )
            return true;
        else
            return false;
    }

    /// <summary>
    /// Among the scope boxes that strictly contain sbo in plan, picks the one with the largest
    /// Area. Its first condition is returned only if all four of its planes are set; otherwise, or
    /// when no box encloses sbo, sboc is returned. Example: boxes A with area 500 and B with area
    /// 2000 both enclose sbo, so B's first condition is used.
    /// </summary>
    private static object GetParentScopeBox(
        ScopeBoxOpt sbo,
        List<ScopeBoxOpt> ScopeBoxOptsSmallToLarge,
        ScopeBoxOptCond sboc
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(GetParentScopeBox)}");

        var scopeBoxOpts = ScopeBoxOptsSmallToLarge
            .Where(w =>
                w.bb != null && sbo.bb != null &&
                (sbo.bb.Min.X > w.bb.Min.X && sbo.bb.Max.X < w.bb.Max.X) &&
                (sbo.bb.Min.Y > w.bb.Min.Y && sbo.bb.Max.Y < w.bb.Max.Y)
            )
            .ToList();

        if (scopeBoxOpts.Count > 0)
        {
            var tmpSbo = scopeBoxOpts.OrderByDescending(f => f.Area).ToList()[0];
            var tmpSboc = tmpSbo.Conditions.Select(sbocTmp => sbocTmp).ToList()[0];

            if (tmpSboc.ToPlane1 != null && tmpSboc.ToPlane2 != null && tmpSboc.FromPlane1 != null &&
                tmpSboc.FromPlane2 != null)
                return tmpSboc;
            else
                return sboc;
        }

        return sboc;
    }

    /// <summary>
    /// Scans the references in order and stops at the first match, either on ElementId or, when
    /// rpRefStable is given, on an identical stable representation string. Conversion errors are
    /// logged and the scan continues. Returns a boxed bool, false for a dimension without
    /// references.
    /// </summary>
    public static object HasReferencePlane(Document doc, Dimension d, ElementId rpId, string rpRefStable)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(HasReferencePlane)}");

        if (d.References == null)
            return false;

        var hasRef = false;
        var refs = d.References;

        for (var i = 0; i <= refs.Size - 1; i++)
        {
            Reference r = refs[i];
            if (ReferenceEquals(r, null))
                continue;

            if (!ReferenceEquals(r.ElementId, null) && r.ElementId == rpId)
            {
                hasRef = true;
                break;
            }

            // Fallback to stable string comparison if element IDs don't match
            if (!ReferenceEquals(rpRefStable, null))
            {
                try
                {
                    string stable = r.ConvertToStableRepresentation(doc);
                    if (string.Equals(stable, rpRefStable, StringComparison.Ordinal))
                    {
                        hasRef = true;
                        break;
                    }
                }
                catch (Exception)
                {
                    Logger.LogWarning(rpRefStable + " : Failed to convert reference to stable representation.");
                }
            }
        }

        return hasRef;
    }

    /// <summary>
    /// True for ReferencePlane instances and for any element in OST_CLines. An element without a
    /// category returns false, even when it is a ReferencePlane.
    /// </summary>
    public static bool IsReferencePlane(Element elem)
    {
        if (ReferenceEquals(elem, null))
            return false;

        // Guard category access (some elements have no valid category)
        if (!ReferenceEquals(elem.Category, null))
        {
            // The category id's value is cast straight to BuiltInCategory. A custom category gives
            // a value that matches no named member, so it fails the test.
            var intVal = elem.Category.Id.Value;
            var bic = (BuiltInCategory)intVal;
            if (elem is ReferencePlane || bic == BuiltInCategory.OST_CLines)
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Reads the "Groups" entity list from the first project information element, trying the
    /// current schema first and then the old one. Returns false, leaving savedEntries untouched,
    /// when neither schema holds data or the read throws; pGroupInfoDao is set either way once the
    /// element is found. First throws when the document has no project information element.
    /// </summary>
    private static bool TryGetSavedGroupEntries(
        Document doc,
        ref IElementDao pGroupInfoDao,
        ref IList<Entity> savedEntries
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(TryGetSavedGroupEntries)}");

        SchemaDto schemaDto = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();

        var projectInfoElem = new FilteredElementCollector(doc)
            .OfCategory(BuiltInCategory.OST_ProjectInformation)
            .First();

        pGroupInfoDao = ElementDaoFactory.Create(projectInfoElem);

        var entityDao = pGroupInfoDao.GetEntity(schemaDto);

        if (!entityDao.IsValid())
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(TryGetSavedGroupEntries)}: " +
                            "New schema not found — trying old schema.");
            entityDao = pGroupInfoDao.GetEntity(SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old());
        }

        if (!entityDao.IsValid())
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(TryGetSavedGroupEntries)}: " +
                            "No schema data found — nothing to recover.");
            return false;
        }

        try
        {
            savedEntries = entityDao.Get<IList<Entity>>("Groups");
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(TryGetSavedGroupEntries)}: " +
                            $"Read {savedEntries.Count} saved group entries.");
            return true;
        }
        catch (Exception readEx)
        {
            Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(TryGetSavedGroupEntries)}: " +
                              $"Could not read Groups from schema. Error: {readEx.Message}");
            return false;
        }
    }

    /// <summary>
    /// Returns true at the first entry whose GroupID no longer resolves to a valid element, or
    /// whose reading throws. An empty list returns false, so recovery is skipped.
    /// </summary>
    private static bool HasStaleGroupIds(Document doc, IList<Entity> savedEntries)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(HasStaleGroupIds)}");

        foreach (var entity in savedEntries)
        {
            try
            {
                var sgoDao = EntityDaoFactory.CreateFromEntity(entity);
                var groupId = SettingTools.GetFieldValueRelatedToElementId(sgoDao, "GroupID");
                var candidate = doc.GetElement(new ElementId(groupId));

                if (ReferenceEquals(candidate, null) || !candidate.IsValidObject)
                {
                    Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(HasStaleGroupIds)}: " +
                                    $"Stale group ID detected: {groupId}.");
                    return true;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(HasStaleGroupIds)}: " +
                                  $"Exception reading entry — treating as stale. Error: {ex.Message}");
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// The set starts with the names of all elements in OST_VolumeOfInterest. Each saved GroupName
    /// and its base name from BaseTypeNameStrict are then added, and unreadable entries are skipped
    /// with a warning.
    /// </summary>
    private static HashSet<string> BuildGarbeRenScopeBoxNameSet(
        Document doc,
        IList<Entity> savedEntries,
        PreviewService svc
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(BuildGarbeRenScopeBoxNameSet)}");

        var scopeBoxNames = new FilteredElementCollector(doc)
            .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
            .ToElements()
            .Select(e => e.Name)
            .ToHashSet();

        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(BuildGarbeRenScopeBoxNameSet)}: " +
                        $"Found {scopeBoxNames.Count} live scope box name(s).");

        // Also include names stored in the schema, so groups can still be identified
        // even when the scope-box element itself is gone.
        foreach (var entity in savedEntries)
        {
            try
            {
                var dao = EntityDaoFactory.CreateFromEntity(entity);
                var schemaName = dao.Get<string>("GroupName");
                if (string.IsNullOrEmpty(schemaName)) continue;
                scopeBoxNames.Add(schemaName);

                var baseName = svc.BaseTypeNameStrict(schemaName);
                if (!string.IsNullOrEmpty(baseName)) scopeBoxNames.Add(baseName);
            }
            catch (Exception entryEx)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(BuildGarbeRenScopeBoxNameSet)}: " +
                                  $"Could not read GroupName from schema entry. Error: {entryEx.Message}");
            }
        }

        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(BuildGarbeRenScopeBoxNameSet)}: " +
                        $"Name set contains {scopeBoxNames.Count} total entries after schema fallback.");
        return scopeBoxNames;
    }

    /// <summary>
    /// Example with "SB1" in the set: "SB1", "SB1(Details)0" and any name whose base name is "SB1"
    /// all match. A group named exactly like any scope box in the document matches as well.
    /// </summary>
    private static bool IsGarbeRenGroupName(
        string name,
        HashSet<string> scopeBoxNames,
        PreviewService svc
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(IsGarbeRenGroupName)}: Checking '{name}'.");

        if (string.IsNullOrEmpty(name))
            return false;

        // Match the naming patterns used for solve groups:
        // 1. Exact scope box name
        // 2. Base type name
        // 3. <scopeBoxName>(...) pattern — covers <sb>(<workset>) and <sb>(Details)...
        var baseName = svc.BaseTypeNameStrict(name);
        if (scopeBoxNames.Contains(name) || scopeBoxNames.Contains(baseName))
            return true;

        return scopeBoxNames.Any(sbName =>
            name.StartsWith(sbName + "("));
    }

    /// <summary>
    /// Works in three passes: record each valid group's name and type id, ungroup every group, then
    /// delete the recorded types. Failures in the second and third passes are logged per item and
    /// do not stop the loop.
    /// </summary>
    private static void UngroupStaleGarbeRenGroups(Document doc, List<Group> garbeRenGroups)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(UngroupStaleGarbeRenGroups)}: Processing {garbeRenGroups.Count} group(s).");

        // Type ids are captured before any ungrouping, so they stay known once the groups are
        // gone. Several groups of one type add the same id more than once.
        var groupTypeIdsToDelete = new List<(string Name, ElementId TypeId)>();

        foreach (var group in garbeRenGroups)
        {
            if (ReferenceEquals(group, null) || !group.IsValidObject)
                continue;

            var typeId = !ReferenceEquals(group.GroupType, null) && group.GroupType.IsValidObject
                ? group.GroupType.Id
                : ElementId.InvalidElementId;
            groupTypeIdsToDelete.Add((group.Name, typeId));
        }

        foreach (var group in garbeRenGroups)
        {
            var groupName = "(unknown)";
            try
            {
                if (group is not { IsValidObject: true })
                    continue;

                groupName = group.Name;
                group.UngroupMembers();
                Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(UngroupStaleGarbeRenGroups)}: Ungrouped '{groupName}'.");
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(UngroupStaleGarbeRenGroups)}: " +
                                  $"Could not ungroup '{groupName}'. Error: {ex.Message}");
            }
        }

        foreach (var (name, typeId) in groupTypeIdsToDelete)
        {
            if (typeId == ElementId.InvalidElementId)
                continue;

            try
            {
                var typeToken = doc.GetElement(typeId);
                // A type already deleted for an earlier entry no longer resolves to a valid
                // element and is skipped here.
                if (typeToken is not null && typeToken.IsValidObject)
                {
                    doc.Delete(typeId);
                    Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(UngroupStaleGarbeRenGroups)}: Deleted GroupType for '{name}'.");
                }
            }
            catch (Exception deleteEx)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(UngroupStaleGarbeRenGroups)}: " +
                                  $"Could not delete GroupType for '{name}'. Error: {deleteEx.Message}");
            }
        }
    }

    /// <summary>
    /// Deletes every group type that matches IsGarbeRenGroupName and has no live instance. It runs
    /// after UngroupStaleGarbeRenGroups, so types left empty there count as orphaned. The type list
    /// is copied with ToList before the loop deletes anything.
    /// </summary>
    private static void DeleteOrphanedGarbeRenGroupTypes(
        Document doc,
        HashSet<string> scopeBoxNames,
        PreviewService svc
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(DeleteOrphanedGarbeRenGroupTypes)}");

        var allGroupTypeIdsWithInstances = new FilteredElementCollector(doc)
            .OfClass(typeof(Group))
            .Cast<Group>()
            .Where(g => g is not null && ((Element)g).IsValidObject && g.GroupType != null)
            .Select(g => g.GroupType.Id)
            .ToHashSet();

        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(DeleteOrphanedGarbeRenGroupTypes)}: " +
                        $"{allGroupTypeIdsWithInstances.Count} GroupType(s) have live instances.");

        foreach (var gt in new FilteredElementCollector(doc)
                     .OfClass(typeof(GroupType))
                     .Cast<GroupType>()
                     .ToList())
        {
            if (ReferenceEquals(gt, null) || !gt.IsValidObject)
                continue;

            var typeName = ((Element)gt).Name;

            if (!IsGarbeRenGroupName(typeName, scopeBoxNames, svc))
                continue;

            if (allGroupTypeIdsWithInstances.Contains(((Element)gt).Id))
                continue;

            try
            {
                doc.Delete(((Element)gt).Id);
                Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(DeleteOrphanedGarbeRenGroupTypes)}: Deleted orphaned GroupType '{typeName}'.");
            }
            catch (Exception delEx)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(DeleteOrphanedGarbeRenGroupTypes)}: " +
                                  $"Could not delete orphaned GroupType '{typeName}'. Error: {delEx.Message}");
            }
        }
    }

    /// <summary>
    /// Deletes group types created during this run that no group in grps or detailGrps uses and no
    /// live group in the document references. Example: if the snapshot held types 10 and 11 and the
    /// document now has 10, 11, 12 and 13, only 12 and 13 are candidates. Each is deleted only when
    /// no group references it, and each check scans every group in the document.
    /// </summary>
    private static void CleanupOrphanedNewGroupTypes(
        Document doc,
        HashSet<ElementId> preExistingIds,
        List<Group> grps,
        List<Group> detailGrps
    )
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(CleanupOrphanedNewGroupTypes)}");

        var usedTypeIds = new HashSet<ElementId>();
        foreach (var g in grps)
        {
            if (g is not null && ((Element)g).IsValidObject && g.GroupType != null && ((Element)g.GroupType).IsValidObject)
                usedTypeIds.Add(((Element)g.GroupType).Id);
        }
        foreach (var g in detailGrps)
        {
            if (g is not null && ((Element)g).IsValidObject && g.GroupType != null && ((Element)g.GroupType).IsValidObject)
                usedTypeIds.Add(((Element)g.GroupType).Id);
        }

        var allTypeIdsNow = new FilteredElementCollector(doc)
            .OfClass(typeof(GroupType))
            .Select(gt => gt.Id)
            .ToList();

        var cleaned = 0;
        foreach (var typeId in allTypeIdsNow)
        {
            if (preExistingIds.Contains(typeId)) continue;
            if (usedTypeIds.Contains(typeId))    continue;

            // Only delete if no live group references this GroupType.
            var isReferenced = new FilteredElementCollector(doc)
                .OfClass(typeof(Group))
                .Cast<Group>()
                .Any(g => g is not null && ((Element)g).IsValidObject
                          && g.GroupType != null
                          && ((Element)g.GroupType).Id == typeId);
            if (isReferenced) continue;

            try
            {
                var name = doc.GetElement(typeId)?.Name ?? "(unknown)";
                doc.Delete(typeId);
                cleaned++;
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(CleanupOrphanedNewGroupTypes)}: " +
                                  $"Deleted orphaned GroupType '{name}' (Id={typeId.Value}).");
            }
            catch (Exception cleanEx)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(CleanupOrphanedNewGroupTypes)}: " +
                                  $"Could not delete orphaned GroupType Id={typeId.Value}. Error: {cleanEx.Message}");
            }
        }

        if (cleaned > 0)
            Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(CleanupOrphanedNewGroupTypes)}: " +
                              $"Cleaned up {cleaned} orphaned GroupType(s).");
    }

    /// <summary>
    /// Removes only the entity of the current schema. An entity stored under the old schema, which
    /// TryGetSavedGroupEntries may have read, stays on the element.
    /// </summary>
    private static void ClearSolveInPlaceSchema(IElementDao pGroupInfoDao)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(ClearSolveInPlaceSchema)}");

        var schemaDto = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();

        if (pGroupInfoDao.GetEntity(schemaDto).IsValid())
        {
            pGroupInfoDao.DeleteEntity(schemaDto);
            Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(ClearSolveInPlaceSchema)}: Schema cleared.");
        }
        else
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(ClearSolveInPlaceSchema)}: Schema already absent — nothing to clear.");
        }
    }

    /// <summary>
    /// Detects and repairs stale solve-in-place state left behind by an
    /// interrupted session.
    /// </summary>
    public static void RecoverFromStaleSolveState(Document doc)
    {
        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(RecoverFromStaleSolveState)}");

        IElementDao pGroupInfoDao = null;
        IList<Entity> savedEntries = null;

        // Without a readable record there is nothing to compare against, so the document is left
        // unchanged.
        if (!TryGetSavedGroupEntries(doc, ref pGroupInfoDao, ref savedEntries))
            return;

        // Recovery runs only when at least one saved group id is stale. A fully valid record
        // leaves the document as it is.
        if (!HasStaleGroupIds(doc, savedEntries))
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(RecoverFromStaleSolveState)}: " +
                            "All saved group IDs are valid — no recovery needed.");
            return;
        }

        Logger.LogTrace($"{nameof(SolveInPlaceService)}.{nameof(RecoverFromStaleSolveState)}: " +
                        "Detected stale group IDs — attempting recovery.");

        var svc = new PreviewService();
        var scopeBoxNames = BuildGarbeRenScopeBoxNameSet(doc, savedEntries, svc);

        // Groups are matched by name alone, so every matching group is ungrouped, including groups
        // whose ids are still valid in the record.
        var garbeRenGroups = new FilteredElementCollector(doc)
            .OfClass(typeof(Group))
            .Cast<Group>()
            .Where(g => g is not null && ((Element)g).IsValidObject && IsGarbeRenGroupName(((Element)g).Name, scopeBoxNames, svc))
            .ToList();

        Logger.LogTrace($"{nameof(SolveInPlaceService)}.{nameof(RecoverFromStaleSolveState)}: " +
                        (garbeRenGroups.Count == 0
                            ? "No GarbeRen groups found — clearing schema only."
                            : $"Cleaning up {garbeRenGroups.Count} stale group(s)."));

        // Ungrouping, type deletion and clearing the record commit together in one SubTransaction,
        // which needs an open Transaction around it.
        using (var rt = new SubTransaction(doc))
        {
            rt.Start();

            UngroupStaleGarbeRenGroups(doc, garbeRenGroups);
            DeleteOrphanedGarbeRenGroupTypes(doc, scopeBoxNames, svc);
            ClearSolveInPlaceSchema(pGroupInfoDao);

            rt.Commit();
        }
    }
}
