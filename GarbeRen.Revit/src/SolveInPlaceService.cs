/*
 * Groups the elements found inside scope boxes into Revit model and detail groups, and separately
 * repairs group state left behind by an earlier solve. CreateGroupedGeometry walks the scope boxes
 * from smallest to largest and hands each one to ProcessScopeBoxForGrouping. That method works out
 * a translation and walks the views, and ProcessViewForGrouping collects and filters elements,
 * then calls GroupElems to create groups per workset or as one model group plus one detail group.
 * Created groups, their translations and the grouped IDs are appended to caller-owned lists that
 * the code keeps index-aligned. RecoverFromStaleSolveState reads saved group entries from the
 * project information element, and when any entry no longer resolves it ungroups matching groups,
 * deletes their unused group types and clears the stored entity inside one subtransaction.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.SolveInPlace;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
namespace GarbeRen.Revit
{
    /// <summary>
    /// Stateless helper class: all data flows through parameters and caller-owned lists, so two
    /// calls share nothing except the Revit document itself.
    /// </summary>
    public static class SolveInPlaceService
    {

        /// <summary>
        /// The output lists grps, detailGrps, listOfGrps, Translations and DetailTranslations are
        /// only ever appended to, never cleared, so the caller must pass fresh or intentionally
        /// pre-filled lists. listOfGrps[k] and Translations[k] describe the same scope box, and
        /// detailGrps[k] pairs with DetailTranslations[k]. Errors are reported through dialogs and
        /// the log rather than rethrown.
        /// </summary>
        public static void CreateGroupedGeometry(Document doc, List<ScopeBoxOpt> ScopeBoxOptsSmallToLarge, List<OptSel> OptSels, List<Group> grps, List<Group> detailGrps, List<List<ElementId>> listOfGrps, List<XYZ> Translations, List<XYZ> DetailTranslations, bool ThreeD, string SolveInPlaceType, List<ViewModel> ViewPlans, ref string msg, List<WorksetPreview> activeWorksets)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(CreateGroupedGeometry)}");
            // Snapshot all GroupType IDs before any scope boxes are processed.
            // If a scope box's elements fail to group (throws or NewGroup returns
            // null), any GroupType created via NewGroupType/NewGroup is orphaned
            // and will block the next apply attempt with "name already exists."
            // The cleanup below removes only IDs that didn't exist before this call.
            var preExistingGroupTypeIds = new HashSet<ElementId>(
                new FilteredElementCollector(doc)
                    .OfClass(typeof(GroupType))
                    .Select(gt => gt.Id));
            try
            {
                // Shared across all scope boxes and views: every element routed for moving is
                // appended here by AddPassedElements, so the list accumulates over the whole call.
                var SelElemIds = new List<ElementId>();
                // Snapshot the user's current active workset so it can be restored after any
                // SetActiveWorksetId calls made during scope box processing.
                var worksetTable = doc.GetWorksetTable();
                // Read before any scope box is processed, because ProcessWorksetGroups calls
                // SetActiveWorksetId once for each workset it groups.
                var userActiveWsId = worksetTable.GetActiveWorksetId();
                WorkSetSaves.SaveActiveWorksetId(userActiveWsId);
                // Order matters: smaller scope boxes are handled first, and elements that already
                // belong to a group are skipped later in GetScopeBoxElems, so an element grouped
                // by an inner box is not grabbed again by an enclosing one.
                foreach (var sbo in ScopeBoxOptsSmallToLarge)
                    ProcessScopeBoxForGrouping(doc, sbo, ScopeBoxOptsSmallToLarge, OptSels, grps, detailGrps, listOfGrps, Translations, DetailTranslations, ThreeD, SolveInPlaceType, ViewPlans, ref msg, activeWorksets, SelElemIds);
                // Runs on success as well, because GroupElems and ProcessWorksetGroups catch their
                // own exceptions, which can leave new, uninstantiated group types behind even when
                // no exception reaches this method.
                CleanupOrphanedNewGroupTypes(doc, preExistingGroupTypeIds, grps, detailGrps);
            }
            catch (Exception ex)
            {
                // SetProjectError and ClearProjectError bracket each handler in this file and set
                // and then reset the Visual Basic runtime error state.
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                try
                {
                    // Cleanup is attempted before the error dialog, so a failed scope box does not
                    // leave new group types that would collide with names on the next run.
                    CleanupOrphanedNewGroupTypes(doc, preExistingGroupTypeIds, grps, detailGrps);
                }
                catch (Exception ex1)
                {
                    // A cleanup failure is only logged, so the original exception is still the one
                    // shown and logged below.
                    ProjectData.SetProjectError(ex1);
                    Exception ex3 = ex1;
                    Logger.LogWarning(ex3);

                    ProjectData.ClearProjectError();
                }
                // Only reached for exceptions that escaped the per-scope-box handlers; the dialog
                // is shown first and the error is logged after it.
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("creating Group");
                Logger.LogError(nameof(CreateGroupedGeometry), ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>Processes a single scope box: derives translation, collects elements across ThreeD/orthographic views, and groups them.</summary>
        private static void ProcessScopeBoxForGrouping(Document doc, ScopeBoxOpt sbo, List<ScopeBoxOpt> ScopeBoxOptsSmallToLarge, List<OptSel> OptSels, List<Group> grps, List<Group> detailGrps, List<List<ElementId>> listOfGrps, List<XYZ> Translations, List<XYZ> DetailTranslations, bool ThreeD, string SolveInPlaceType, List<ViewModel> ViewPlans, ref string msg, List<WorksetPreview> activeWorksets, List<ElementId> SelElemIds)
        {
            // checked turns integer overflow into an OverflowException, although the arithmetic
            // here is on doubles, where checked has no effect.
            checked
            {
                Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(ProcessScopeBoxForGrouping)}");
                // A scope box deleted since the options were built is skipped silently, adding
                // nothing to listOfGrps or Translations.
                if (!sbo.ScopeBox.IsValidObject)
                    return;
                var trueConditions = GetScopeBoxTrueConditions(sbo, OptSels, SolveInPlaceType);
                // When no condition applies, because the rules failed or the solve type is not
                // recognized, the scope box adds nothing to any output list.
                if (trueConditions.Count < 1)
                    return;

                // Only the first applicable condition drives the translation, and any further true
                // conditions are ignored.
                var sboc = trueConditions[0];
                // GetParentScopeBox returns object, so the cast is needed. When no enclosing box
                // qualifies, it returns sboc itself.
                var pSboc = (ScopeBoxOptCond)GetParentScopeBox(sbo, ScopeBoxOptsSmallToLarge, sboc);
                if (sboc.xyzFrom == null || sboc.xyzTo == null)
                    return;

                // Horizontal move from this box's origin point to the parent's target point, with
                // Z forced to 0. Example: parent xyzTo (100, 50, 10) and sboc.xyzFrom (20, 10, 0)
                // give (80, 40, 0). When the parent is sboc itself, this is xyzTo minus xyzFrom of
                // the same condition.
                var xyzTrans = new XYZ(pSboc.xyzTo.X - sboc.xyzFrom.X,
                    pSboc.xyzTo.Y - sboc.xyzFrom.Y, 0.0);
                // Collects the group IDs made for this scope box across every processed view. They
                // are published together below only if at least one group was made.
                var concatList = new List<ElementId>();
                // With no view list, only the active view is used, so detail elements are picked
                // up only when they are owned by that view.
                List<ViewModel> viewModels = ViewPlans == null ? new List<ViewModel> { new(doc.ActiveView) } : new List<ViewModel>(ViewPlans);
                // Child boxes lie strictly inside this box in X and Y; touching edges do not
                // count. Example: a parent spanning 0–100 and a child spanning 10–90 qualify, but
                // a child spanning 0–90 does not. Z extents are ignored.
                var childScopeBoxes = ScopeBoxOptsSmallToLarge.Where(child => child.bb != null && sbo.bb != null
                    && child.ScopeBox.Id != sbo.ScopeBox.Id
                    && child.bb.Min.X > sbo.bb.Min.X
                    && child.bb.Min.Y > sbo.bb.Min.Y
                    && child.bb.Max.X < sbo.bb.Max.X
                    && child.bb.Max.Y < sbo.bb.Max.Y).ToList();
                foreach (var vp in viewModels)
                {
                    ProcessViewForGrouping(doc, sbo, grps, detailGrps, DetailTranslations, xyzTrans, ref msg, activeWorksets, SelElemIds, vp, ThreeD, concatList, childScopeBoxes);
                    // In 3D mode no detail elements are gathered, so a single pass over the first
                    // view is enough.
                    if (ThreeD)
                        break;
                }

                // Skipping the empty case keeps Translations and listOfGrps the same length, with
                // one entry for each scope box that actually produced groups.
                if (concatList.Count <= 0)
                    return;
                Translations.Add(xyzTrans);
                listOfGrps.Add(concatList);
            }
        }

        /// <summary>
        /// Maps the solve type string to the conditions to use. The preview type keeps only
        /// conditions whose rule passes against the selected options, the partial type keeps every
        /// condition, and any other string yields an empty list, which makes the caller skip the
        /// scope box.
        /// </summary>
        private static List<ScopeBoxOptCond> GetScopeBoxTrueConditions(ScopeBoxOpt sbo, List<OptSel> OptSels, string SolveInPlaceType)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(GetScopeBoxTrueConditions)}");
            switch (SolveInPlaceType)
            {
                case "Solve In Place Preview":
                    return (from sbocTmp in sbo.Conditions
                           where OptionRule.SolveRule(OptSels, sbocTmp.Rule)
                           select sbocTmp).ToList();
                case "Solve In Place Partial":
                    {
                        var Conditions = sbo.Conditions;
                        // The partial path copies all conditions with no rule check, so the first
                        // condition in stored order becomes the one used by the caller.
                        return (from sbocTmp in Conditions
                               select sbocTmp).ToList();
                    }
            }
            return new();
        }

        /// <summary>Processes a single view context: translates pre-selected elements and collects matching elements from the scope box.</summary>
        private static void ProcessViewForGrouping(Document doc, ScopeBoxOpt sbo, List<Group> grps, List<Group> detailGrps, List<XYZ> DetailTranslations, XYZ xyzTrans, ref string msg, List<WorksetPreview> activeWorksets, List<ElementId> SelElemIds, ViewModel vp, bool ThreeD, List<ElementId> concatList, List<ScopeBoxOpt> childScopeBoxes)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(ProcessViewForGrouping)}");
            var MoveElemIds = new List<ElementId>();
            var DetailElemIds = new List<ElementId>();
            // A new WorkSetSaves for each view, filled by GetScopeBoxElems, tells
            // ProcessWorksetGroups which worksets the collected elements come from.
            var wss = new WorkSetSaves();
            GetScopeBoxElems(doc, sbo, activeWorksets, ThreeD, DetailElemIds, vp, MoveElemIds, SelElemIds, wss);
            if (childScopeBoxes.Count > 0)
            {
                var childElemIds = new HashSet<ElementId>();
                // Elements belonging to any strictly nested scope box are removed here, so they
                // are left for the nested box's own pass and are not grouped into the enclosing
                // box's group.
                foreach (var child in childScopeBoxes)
                    foreach (var elem in child.Elems)
                        if (elem?.IsValidObject == true)
                            childElemIds.Add(elem.Id);
                MoveElemIds.RemoveAll(id => childElemIds.Contains(id));
                DetailElemIds.RemoveAll(id => childElemIds.Contains(id));
            }
            // A view that yields no elements creates no subtransaction and adds nothing to
            // concatList.
            if (MoveElemIds.Count > 0 || DetailElemIds.Count > 0)
            {
                // The subtransaction is committed even when GroupElems has caught an error,
                // because GroupElems never rethrows; the cleanup in CreateGroupedGeometry deals
                // with any leftover group types.
                using var subTransaction = new SubTransaction(doc);
                subTransaction.Start();
                // Passes msg by value and i as 0, so the detail group base name built in
                // CreateDetailGroup ends with "0".
                GroupElems(doc, MoveElemIds, DetailElemIds, wss, sbo, concatList, grps, detailGrps, DetailTranslations, xyzTrans, msg, 0);
                subTransaction.Commit();
            }
        }

        /// <summary>
        /// Creates the groups for one view and scope box and appends them to the caller's lists.
        /// Both catch blocks show a warning dialog and log the failure instead of propagating it.
        /// </summary>
        private static void GroupElems(Document doc, List<ElementId> MoveElemIds, List<ElementId> DetailElemIds, WorkSetSaves wss, ScopeBoxOpt sbo, List<ElementId> concatList, List<Group> grps, List<Group> detailGrps, List<XYZ> DetailTranslations, XYZ xyzTrans, string msg, int i)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(GroupElems)}");
            Group group = null;
            Group detailGroup = null;
            // Records which of the two creation steps was running, so the failure message names
            // the right group kind and element list.
            bool wasCreatingDetailGroup = false;
            try
            {

                if (i != 0)
                    return;

                if (doc.IsWorkshared)
                {
                    // In a workshared document the model elements get one group for each workset,
                    // and each group is added to grps and concatList inside ProcessWorksetGroups.
                    grps.AddRange(ProcessWorksetGroups(doc, MoveElemIds, wss, sbo, xyzTrans, concatList));
                    // In the workshared path, detail groups go into detailGrps with one
                    // DetailTranslations entry each, so the two lists stay index-aligned. The
                    // non-workshared path adds a detail group to grps, detailGrps and
                    // DetailTranslations.
                    var wsDetailGrps = ProcessWorksetGroups(doc, DetailElemIds, wss, sbo, xyzTrans, concatList, isDetailWorksetGroup: true);
                    detailGrps.AddRange(wsDetailGrps);
                    // Adds one translation per detail group, all the same value, so
                    // DetailTranslations grows exactly as detailGrps does.
                    DetailTranslations.AddRange(wsDetailGrps.Select(_ => xyzTrans));
                }
                else
                {
                    // Either creator returns null for an empty or fully stale ID list, and
                    // AddGroupToLists then skips that group.
                    group = CreateNonWorksharedGroup(doc, MoveElemIds, sbo);
                    wasCreatingDetailGroup = true;
                    detailGroup = CreateDetailGroup(doc, DetailElemIds, sbo, i);
                    wasCreatingDetailGroup = false;
                }

                // The workshared path has already filled every list above, so AddGroupToLists must
                // not run again here.
                if (doc.IsWorkshared)
                    return;
                AddGroupToLists(group, detailGroup, concatList, grps, detailGrps, DetailTranslations, xyzTrans);
            }
            catch (ArgumentException ex)
            {
                // ArgumentException is treated as a group type name clash. The message names the
                // scope box so the user can look for an existing group with that name.
                ProjectData.SetProjectError(ex);
                ArgumentException myError = ex;
                msg = "Unable to create Group. Please check to see if you have any groups in the project by the name " + sbo.ScopeBox.Name;
                MessageBox.Show(msg, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                Logger.LogWarning(
                    $"{nameof(SolveInPlaceService)}.{nameof(GroupElems)}: Duplicate GroupType name for scope box '{sbo.ScopeBox.Name}'. " +
                    $"MoveElemIds: {FormatElementIdSummary(MoveElemIds)}. DetailElemIds: {FormatElementIdSummary(DetailElemIds)}. " +
                    $"Error: {myError.Message}");
                ProjectData.ClearProjectError();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception error = ex;
                // Example: if CreateDetailGroup throws, the flag is still true, so the message
                // says "detail" and probes DetailElemIds. If CreateNonWorksharedGroup throws, it
                // says "model" and uses MoveElemIds.
                msg = BuildGroupFailureMessage(doc, sbo, wasCreatingDetailGroup ? DetailElemIds : MoveElemIds, wasCreatingDetailGroup);
                // BuildGroupFailureMessage probes each element in its own rolled-back
                // subtransaction, so this dialog can be slow for large selections.
                MessageBox.Show(msg, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                Logger.LogWarning(
                    $"{nameof(SolveInPlaceService)}.{nameof(GroupElems)}: Failed for scope box '{sbo.ScopeBox.Name}'. " +
                    $"MoveElemIds: {FormatElementIdSummary(MoveElemIds)}. DetailElemIds: {FormatElementIdSummary(DetailElemIds)}. " +
                    $"Error: {error.GetType().FullName}: {error.Message}");
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Returns only the groups made here; a failure for one workset is logged and the loop
        /// moves on to the next workset.
        /// </summary>
        private static List<Group> ProcessWorksetGroups(Document doc, List<ElementId> MoveElemIds, WorkSetSaves wss, ScopeBoxOpt sbo, XYZ xyzTrans, List<ElementId> concatList, bool isDetailWorksetGroup = false)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(ProcessWorksetGroups)}");
            var grps = new List<Group>();
            var processedWorksets = new List<WorksetId>();
            // An empty ID list returns at once, before any SetActiveWorksetId call, so the active
            // workset is left unchanged.
            if (!MoveElemIds.Any())
                return grps;
            // wss.ListOfElems drives the loop, so only worksets of elements recorded by
            // AddWorkSetIDs are visited. The IDs grouped are still taken from MoveElemIds.
            foreach (var elem in wss.ListOfElems)
            {
                // Rebuilt from the integer value so it compares by value against processedWorksets
                // and against element WorksetIds.
                var workSetId = new WorksetId(elem.WorksetId.IntegerValue);
                // A workset is added to processedWorksets only after its group is created. If
                // creation fails, a later element of the same workset tries it again.
                if (processedWorksets.Contains(workSetId))
                    continue;

                // New elements are created in the active workset, so this makes the new group
                // instance belong to the same workset as its members.
                doc.GetWorksetTable().SetActiveWorksetId(workSetId);
                // Picks the IDs in this workset; it runs before FilterValidElementIds, so the
                // element lookup uses IDs that have not yet been checked.
                var filteredStaleIds = MoveElemIds.Where(id => doc.GetElement(id).WorksetId == workSetId).ToList();
                if (filteredStaleIds.Count == 0) continue;
                var filteredIds = FilterValidElementIds(doc, filteredStaleIds);
                if (filteredIds.Count == 0)
                {
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(ProcessWorksetGroups)}: All elements invalidated for workset {workSetId.IntegerValue} in scope box '{sbo.ScopeBox.Name}'.");
                    continue;
                }

                try
                {
                    // Detail and model groups get different base names, so both kinds can exist
                    // for the same workset. GetUniqueGroupTypeName adds a numeric suffix if the
                    // name is taken.
                    var groupName = isDetailWorksetGroup
                        ? GetUniqueGroupTypeName(doc, sbo.ScopeBox.Name + "(Details)(" + workSetId.ToString() + ")")
                        : GetUniqueGroupTypeName(doc, sbo.ScopeBox.Name + "(" + workSetId.ToString() + ")");
                    EnsureGroupTypeNameAvailable(doc, groupName);
                    var group = doc.Create.NewGroup(filteredIds);
                    if (isDetailWorksetGroup)
                    {
                        // NewGroup creates its group type with a default name; renaming it right
                        // away gives the type the scope box based name.
                        group.GroupType.Name = groupName;
                        // Reuses AddGroupToLists with throwaway lists, so only concatList and the
                        // returned grps list keep the detail group here.
                        AddGroupToLists(null, group, concatList, new List<Group>(), grps, new List<XYZ>(), xyzTrans);
                    }
                    else
                    {
                        group.GroupType.Name = groupName;
                        AddGroupToLists(group, null, concatList, grps, new List<Group>(), new List<XYZ>(), xyzTrans);
                    }
                    processedWorksets.Add(workSetId);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception error = ex;
                    Logger.LogWarning(
                        $"{nameof(SolveInPlaceService)}.{nameof(ProcessWorksetGroups)}: Failed to create group for workset {workSetId.IntegerValue} " +
                        $"in scope box '{sbo.ScopeBox.Name}'. Elements: {FormatElementIdSummary(filteredIds)}. Error: {error.Message}");
                    ProjectData.ClearProjectError();
                }
            }
            return grps;
        }

        /// <summary>
        /// Returns baseName if no group type has that exact name. Otherwise it tries "baseName 2",
        /// "baseName 3" and so on. Example: with "SB" and "SB 2" taken, the result is "SB 3". Names
        /// are compared ordinally, so letter case counts.
        /// </summary>
        private static string GetUniqueGroupTypeName(Document doc, string baseName)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(GetUniqueGroupTypeName)}: Resolving unique name for '{baseName}'");
            // The name set is read once, so names created after this point are not seen by this
            // call.
            var existingNames = new HashSet<string>(
                new FilteredElementCollector(doc)
                    .OfClass(typeof(GroupType))
                    .Select(gt => gt.Name));

            if (!existingNames.Contains(baseName))
                return baseName;

            int suffix = 2;
            string candidate;
            do
            {
                candidate = $"{baseName} {suffix}";
                // checked makes the suffix counter throw instead of wrapping at int.MaxValue.
                suffix = checked(suffix + 1);
            }
            while (existingNames.Contains(candidate));

            Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(GetUniqueGroupTypeName)}: Name '{baseName}' already exists — using '{candidate}'.");
            return candidate;
        }

        /// <summary>
        /// Frees desiredName for a new group type. An unused type with that name is deleted, and a
        /// type that still has group instances is renamed to a unique "_old" name instead, because
        /// deleting it would affect placed groups. Failures are only logged, so a later rename to
        /// desiredName can still clash and throw.
        /// </summary>
        private static void EnsureGroupTypeNameAvailable(Document doc, string desiredName)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(EnsureGroupTypeNameAvailable)}: Checking '{desiredName}'");
            var existingType = new FilteredElementCollector(doc)
                .OfClass(typeof(GroupType))
                .Cast<GroupType>()
                .FirstOrDefault(gt => gt != null && gt.IsValidObject && string.CompareOrdinal(gt.Name, desiredName) == 0);

            if (existingType == null)
                return;

            // Scans every group in the document to see whether any placed instance uses the
            // conflicting type.
            bool hasInstances = new FilteredElementCollector(doc)
                .OfClass(typeof(Group))
                .Cast<Group>()
                .Any(g => g != null && g.IsValidObject && g.GroupType != null && g.GroupType.Id == existingType.Id);

            if (!hasInstances)
            {
                try
                {
                    doc.Delete(existingType.Id);
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(EnsureGroupTypeNameAvailable)}: Deleted orphaned GroupType '{desiredName}' (Id={existingType.Id.Value}).");
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception error = ex;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(EnsureGroupTypeNameAvailable)}: Could not delete GroupType '{desiredName}'. Error: {error.Message}");
                    ProjectData.ClearProjectError();
                }
            }
            else
            {
                // Example: if "SB" is in use, it becomes "SB_old", or "SB_old 2" if that name is
                // also taken.
                var newName = GetUniqueGroupTypeName(doc, desiredName + "_old");
                try
                {
                    existingType.Name = newName;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(EnsureGroupTypeNameAvailable)}: Renamed conflicting GroupType '{desiredName}' to '{newName}'.");
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception error = ex;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(EnsureGroupTypeNameAvailable)}: Could not rename GroupType '{desiredName}'. Error: {error.Message}");
                    ProjectData.ClearProjectError();
                }
            }
        }

        /// <summary>
        /// Builds log text. Example: 12 IDs with maxIds 10 give "Count=12 [id1, …, id10, ... (2
        /// more)]". A null or empty list gives "(empty)".
        /// </summary>
        private static string FormatElementIdSummary(List<ElementId> elementIds, int maxIds = 10)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(FormatElementIdSummary)}");
            if (elementIds == null || elementIds.Count == 0)
                return "(empty)";
            var ids = string.Join(", ", elementIds.Take(maxIds).Select(id => id.Value.ToString()));
            if (elementIds.Count > maxIds)
                ids += checked(", ... (" + (elementIds.Count - maxIds).ToString() + " more)");
            return $"Count={elementIds.Count} [{ids}]";
        }

        /// <summary>
        /// Builds the user-facing dialog text. If no single element fails on its own, it lists all
        /// given IDs (up to 20); otherwise it lists the failing ones with their category or type
        /// name.
        /// </summary>
        private static string BuildGroupFailureMessage(Document doc, ScopeBoxOpt sbo, List<ElementId> elementIds, bool isDetailGroup)
        {
                    Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(BuildGroupFailureMessage)}");
                    var groupKind = isDetailGroup ? "detail" : "model";
                    var msg = $"Unable to create the {groupKind} group for scope box \u0027{sbo.ScopeBox.Name}\u0027.";

                    // Actually attempts a one-element group for each ID, so this runs one
                    // subtransaction per element.
                    var ungroupable = FindUngroupableElements(doc, elementIds);
                    if (ungroupable.Count == 0)
                        return msg + "\r\n\r\nRevit could not group the elements in this scope box together. Please check these elements with Manage > Select by ID:\r\n" + FormatElementIdsForUser(elementIds);

                    // At most 20 lines are shown. Example: 23 ungroupable elements give 20 lines
                    // plus "... and 3 more". The log line below still lists all 23 IDs.
                    var idLines = ungroupable.Take(20).Select(e =>
                        $"  • {e.Id.Value} — {(e.Category != null ? e.Category.Name : e.GetType().Name)}").ToList();
                    if (ungroupable.Count > 20)
                        idLines.Add($"  ... and {ungroupable.Count - 20} more");

                    Logger.LogWarning(
                        $"{nameof(SolveInPlaceService)}.{nameof(BuildGroupFailureMessage)}: Ungroupable elements in scope box '{sbo.ScopeBox.Name}': " +
                        string.Join(", ", ungroupable.Select(e => e.Id.Value.ToString())));

                    return msg + "\r\n\r\nRevit could not group these elements:\r\n" + string.Join("\r\n", idLines)
                        + "\r\n\r\nPlease check them with Manage > Select by ID. They may reference or be hosted by elements that are not in this group (for example, a dimension or tag attached to an element outside the scope box).";
                }

        /// <summary>
        /// Finds the elements that Revit refuses to group even on their own. Each probe runs in its
        /// own subtransaction that is always rolled back, so successful probe groups never stay in
        /// the document.
        /// </summary>
        private static List<Element> FindUngroupableElements(Document doc, List<ElementId> elementIds)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(FindUngroupableElements)}");
            if (elementIds == null)
                return new List<Element>();
            var ungroupable = new List<Element>();
            try
            {
                // Stale IDs are dropped first, so GetElement below returns a live element for
                // every failing probe.
                foreach (var id in FilterValidElementIds(doc, elementIds))
                {
                    using var probe = new SubTransaction(doc);
                    probe.Start();
                    try
                    {
                        doc.Create.NewGroup(new List<ElementId> { id });
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        ungroupable.Add(doc.GetElement(id));
                        ProjectData.ClearProjectError();
                    }
                    finally
                    {
                        // Covers both outcomes: a successful NewGroup leaves the probe open and it
                        // is rolled back, undoing the test group.
                        if (probe.GetStatus() == TransactionStatus.Started)
                            probe.RollBack();
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception error = ex;
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(FindUngroupableElements)}: Probe failed. Error: {error.Message}");
                // If the probing loop itself fails, an empty result is returned, which makes
                // BuildGroupFailureMessage fall back to listing every ID.
                ungroupable = new List<Element>();
                ProjectData.ClearProjectError();
            }
            return ungroupable;
        }

        /// <summary>
        /// Plain comma-separated IDs for the dialog. Example: 25 IDs give the first 20 followed by
        /// " ... and 5 more"; null or empty gives "(none)".
        /// </summary>
        private static string FormatElementIdsForUser(List<ElementId> elementIds, int maxIds = 20)
        {
            if (elementIds == null || elementIds.Count == 0)
                return "(none)";
            var ids = string.Join(", ", elementIds.Take(maxIds).Select(id => id.Value.ToString()));
            if (elementIds.Count > maxIds)
                ids += $" ... and {elementIds.Count - maxIds} more";
            return ids;
        }

        /// <summary>
        /// Keeps input order and drops IDs whose element is missing or no longer valid, logging
        /// each dropped ID. It never returns null, but an empty result is possible.
        /// </summary>
        private static List<ElementId> FilterValidElementIds(Document doc, List<ElementId> elementIds)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(FilterValidElementIds)}");
            var result = new List<ElementId>(elementIds.Count);
            foreach (var id in elementIds)
            {
                var e = doc.GetElement(id);
                if (e != null && e.IsValidObject)
                    result.Add(id);
                else
                {
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(FilterValidElementIds)}: Dropping stale element ID {id.Value}.");
                }
            }
            return result;
        }

        /// <summary>
        /// Builds one model group named after the scope box. It returns null when there are no IDs
        /// or all are stale, and lets NewGroup or rename exceptions propagate to GroupElems.
        /// </summary>
        private static Group CreateNonWorksharedGroup(Document doc, List<ElementId> MoveElemIds, ScopeBoxOpt sbo)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(CreateNonWorksharedGroup)}");
            if (MoveElemIds.Count == 0)
                return null;
            var filteredIds = FilterValidElementIds(doc, MoveElemIds);
            if (filteredIds.Count == 0)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(CreateNonWorksharedGroup)}: All elements invalidated before NewGroup for scope box '{sbo.ScopeBox.Name}'.");
                return null;
            }
            // The name is made unique first and then checked by EnsureGroupTypeNameAvailable
            // before NewGroup, so the rename on the next lines does not hit an existing type.
            var uniqueName = GetUniqueGroupTypeName(doc, sbo.ScopeBox.Name);
            EnsureGroupTypeNameAvailable(doc, uniqueName);
            var group = doc.Create.NewGroup(filteredIds);
            group.GroupType.Name = uniqueName;
            return group;
        }

        /// <summary>
        /// Same steps as CreateNonWorksharedGroup, but for the detail element IDs and with a
        /// "(Details)" name.
        /// </summary>
        private static Group CreateDetailGroup(Document doc, List<ElementId> DetailElemIds, ScopeBoxOpt sbo, int i)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(CreateDetailGroup)}");
            if (DetailElemIds.Count == 0)
                return null;
            var filteredIds = FilterValidElementIds(doc, DetailElemIds);
            if (filteredIds.Count == 0)
            {
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(CreateDetailGroup)}: All elements invalidated before NewGroup for scope box '{sbo.ScopeBox.Name}'.");
                return null;
            }
            // Example: scope box "SB01" with i = 0 gives the base name "SB01(Details)0", before
            // any uniqueness suffix.
            var uniqueName = GetUniqueGroupTypeName(doc, sbo.ScopeBox.Name + "(Details)" + Conversions.ToString(i));
            EnsureGroupTypeNameAvailable(doc, uniqueName);
            var group = doc.Create.NewGroup(filteredIds);
            group.GroupType.Name = uniqueName;
            return group;
        }

        /// <summary>
        /// Either group may be null. A detail group goes into grps as well as detailGrps, and its
        /// translation is added with it, so detailGrps and DetailTranslations stay the same length.
        /// </summary>
        private static void AddGroupToLists(Group group, Group detailGroup, List<ElementId> concatList, List<Group> grps, List<Group> detailGrps, List<XYZ> DetailTranslations, XYZ xyzTrans)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(AddGroupToLists)}");
            if (group != null)
            {
                concatList.Add(group.Id);
                grps.Add(group);
            }
            if (detailGroup == null)
                return;

            concatList.Add(detailGroup.Id);
            grps.Add(detailGroup);
            detailGrps.Add(detailGroup);
            DetailTranslations.Add(xyzTrans);
        }

        #region UnlockElements(Document doc, ScopeBoxOpt sbo)

        /// <summary>
        /// Runs before element collection, so reference planes in the scope box can be moved
        /// without their constraints and dimension locks holding them in place.
        /// </summary>
        private static void UnlockElements(Document doc, ScopeBoxOpt sbo)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UnlockElements)}");
            var svc = new PreviewService();
            // LockElement (un)locks the element.  If the element is a
            // reference - and RPs are - all other elements that lock to the
            // ref'd object are UNLOCKED!  The dependent elements must be
            // explicitly deleted to be reconnected
            var refPlaneIds = sbo.Elems
                                 .Where(e => e != null && e.IsValidObject && IsReferencePlane(e))
                                 .Select(e => e.Id).ToList();
            // Regeneration only happens when some reference plane was changed.
            if (refPlaneIds.Count > 0)
            {
                foreach (var rpId in refPlaneIds)
                {
                    // Per plane: remove constraint elements, then unlock dimensions that reference
                    // it, then unlock the plane through PreviewService.
                    RemoveLocksTouchingReferencePlane(doc, rpId);
                    UnlockDimensionsReferencingRP(doc, rpId);
                    svc.LockElement(rpId, false);
                }
                doc.Regenerate();
            }
        }

        #endregion UnlockElements(Document doc, ScopeBoxOpt sbo)

        #region GetScopeBoxElems(Document doc, ScopeBoxOpt sbo, List<WorksetPreview> activeWorksets, bool ThreeD, List<ElementId> DetailElemIds, ViewModel vp, List<ElementId> MoveElemIds, List<ElementId> SelElemIds, WorkSetSaves wss)

        /// <summary>
        /// Sorts the scope box's elements into MoveElemIds and DetailElemIds (SelElemIds gets the
        /// moved ones too) and records each accepted element's workset in wss. Unlocking happens
        /// first, so reference planes are free before collection.
        /// </summary>
        private static void GetScopeBoxElems(Document doc, ScopeBoxOpt sbo, List<WorksetPreview> activeWorksets, bool ThreeD, List<ElementId> DetailElemIds, ViewModel vp, List<ElementId> MoveElemIds, List<ElementId> SelElemIds, WorkSetSaves wss)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(GetScopeBoxElems)}");
            UnlockElements(doc, sbo);
            foreach (var elem in sbo.Elems)
            {
                if (elem is null || !elem.IsValidObject)
                    continue;
                // The workset check applies only to non-detail elements with a category; detail
                // elements and elements without a category are never skipped for their workset
                // here.
                if (elem.Category != null && Conversions.ToBoolean(IsDetailElement(elem)) == false)
                {
                    if (doc.IsWorkshared)
                    {
                        var activeWksp = activeWorksets.Where(w => w.Id == elem.WorksetId);
                        // Elements on worksets missing from activeWorksets are skipped, so the
                        // user's workset choice limits which model elements can move.
                        if (activeWksp.Count() == 0)
                            continue; // Not in an active workset, so filter.
                    }
                }
                // Excluded: pinned elements, nested family instances with a super component,
                // elements without a category, one fixed category ID, and elements already in a
                // group. Grouped ones are skipped because Revit does not allow an element in two
                // groups.
                if (!elem.IsValidObject || elem.Pinned || ProjectTools.GetSuperComponent(elem) != null
                    || elem.Category == null
                    || elem.Category.Id.Value == -2000301L
                    || elem.GroupId != ElementId.InvalidElementId)
                {
                    // Only the already-grouped case is logged; the other exclusions are skipped
                    // silently.
                    if (elem.IsValidObject && elem.GroupId != ElementId.InvalidElementId)
                        Logger.LogWarning(
                            $"{nameof(SolveInPlaceService)}.{nameof(GetScopeBoxElems)}: Skipping element {elem.Id} ({elem.GetType().Name}) in scope box '{sbo.ScopeBox.Name}' — already in group {elem.GroupId}.");
                    continue;
                }

                // wss records the workset only for elements that passed all filters, so
                // ProcessWorksetGroups visits only worksets that hold candidates.
                AddPassedElements(ThreeD, elem, DetailElemIds, vp.View.Id, MoveElemIds, SelElemIds);
                wss.AddWorkSetIDs(elem);
            }
        }

        /// <summary>
        ///     Removes any constraints (alignment, dimension locks, etc.) that depend on the specified Reference Plane,
        ///     freeing it for translation before grouping.
        /// </summary>
        /// <param name="doc">Active document.</param>
        /// <param name="rpId">ElementId of the ReferencePlane to release.</param>
        private static void RemoveLocksTouchingReferencePlane(Document doc, ElementId rpId)
        {
            // The constraint elements to delete are found through GetDependentElements restricted
            // to OST_Constraints, so only constraints that depend on this plane are removed.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(RemoveLocksTouchingReferencePlane)}");
            using (SubTransaction subTransaction = new SubTransaction(doc))
            {
                subTransaction.Start();
                // A non-reference-plane ID returns here without committing the started
                // subtransaction.
                if (!(doc.GetElement(rpId) is ReferencePlane rpElem))
                    return;
                ElementCategoryFilter filter = new ElementCategoryFilter(BuiltInCategory.OST_Constraints);
                IList<ElementId> depIds = rpElem.GetDependentElements(filter);
                try
                {
                    // Deleting constraints can fail; that is logged and the subtransaction is
                    // still committed, so any deletions already made stay in place.
                    if (depIds != null && depIds.Count > 0)
                        doc.Delete(depIds);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception innerEx = ex;
                    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(RemoveLocksTouchingReferencePlane)}: Exception occurred while deleting constraints referencing RP {rpId.Value}.");
                    ProjectData.ClearProjectError();
                }
                subTransaction.Commit();
            }
        }

        /// <summary>
        ///     Unlocks all dimensions (including their segments) that reference the specified ReferencePlane's geometry.
        ///    <para> This is necessary to ensure that a ReferencePlane can safely leave a group without breaking or causing
        ///     lock errors due to residual locked references.</para>
        /// </summary>
        /// <param name="doc">Revit Document.</param>
        /// <param name="rpId">ElementId of the ReferencePlane.</param>
        private static void UnlockDimensionsReferencingRP(Document doc, ElementId rpId, bool @lock = false)
        {
            // Scans every non-type dimension in the document for each reference plane, so the cost
            // grows with dimension count times plane count.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UnlockDimensionsReferencingRP)}");
            using var subTransaction = new SubTransaction(doc);
            subTransaction.Start();
            var allDimensions = from Dimension d in new FilteredElementCollector(doc)
                                    .OfClass(typeof(Dimension))
                                    .WhereElementIsNotElementType()
                                    .ToElements()
                                select d;
            foreach (var d in allDimensions)
            {
                // Passes null as the stable representation, so only a direct ElementId match marks
                // a dimension here.
                object refPlaneInDim = HasReferencePlane(doc, d, rpId, null);
                // HasReferencePlane returns a boxed bool, hence the conversion.
                if (Conversions.ToBoolean(refPlaneInDim))
                    ToggleLock(d, @lock);
            }
            subTransaction.Commit();
        }

        /// <summary>
        ///     Toggles the locking status of a dimension and all its segments, ensuring both the dimension and any constituent segments
        ///     are synchronized in their lock state.
        /// </summary> 
        private static void ToggleLock(Dimension d, bool @lock = false)
        {
            // With lock false (the default) this unlocks. For a multi-segment dimension only the
            // segments are changed, and only those currently locked. For a single-segment
            // dimension the dimension's own flag is changed only when it differs from lock.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ToggleLock)}");
            var svc = new PreviewService();
            if (d.NumberOfSegments > 0)
            {
                foreach (var seg in d.Segments)
                {
                    // Segment properties are read and written through late binding by name, so a
                    // missing member would fail only at run time.
                    if (Conversions.ToBoolean(NewLateBinding.LateGet(seg, null, "IsLocked", new object[0], null, null, null)))
                    {
                        NewLateBinding.LateSet(seg, null, "IsLocked", new object[1] { @lock }, null, null);
                        // Each changed segment's ID is also passed to PreviewService.LockElement
                        // with the same state.
                        svc.LockElement((ElementId)NewLateBinding.LateGet(seg, null, "Id", new object[0], null, null, null), @lock);
                    }
                }
            }
            else if (d.IsLocked != @lock)
            {
                d.IsLocked = @lock;
                svc.LockElement(d.Id, @lock);
            }
        }

        /// <summary>
        /// Decides where one accepted element goes. In plan mode, one category is dropped,
        /// categories in the listed set or annotation elements become detail elements when owned by
        /// the current view, and all others are moved. In 3D mode the listed set (including that
        /// first category) and annotation elements are dropped and everything else is moved.
        /// </summary>
        private static void AddPassedElements(bool ThreeD, Element elem, List<ElementId> DetailElemIds, ElementId vpId, List<ElementId> MoveElemIds, List<ElementId> SelElemIds)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(AddPassedElements)}");
            checked
            {
                if (!ThreeD)
                {
                    // This category is dropped outright in plan mode, even when the element is
                    // owned by the view.
                    if ((long)elem.Category.BuiltInCategory == -2006000L)
                        return;

                    // The negated chain of inequalities is true when the category equals any
                    // listed value, or when the category type is annotation.
                    if (!((long)elem.Category.BuiltInCategory != -2000260L && (long)elem.Category.BuiltInCategory != -2000480L
                        && (long)elem.Category.BuiltInCategory != -2000460L && (long)elem.Category.BuiltInCategory != -2005001L
                        && (long)elem.Category.BuiltInCategory != -2005013L && (long)elem.Category.BuiltInCategory != -2005022L
                        && (long)elem.Category.BuiltInCategory != -2005009L && (long)elem.Category.BuiltInCategory != -2000150L
                        && (long)elem.Category.BuiltInCategory != -2000051L && (long)elem.Category.BuiltInCategory != -2000265L
                        && (long)elem.Category.BuiltInCategory != -2000450L && (long)elem.Category.BuiltInCategory != -2005029L
                        && (long)elem.Category.BuiltInCategory != -2005003L && (long)elem.Category.BuiltInCategory != -2005004L
                        && (long)elem.Category.BuiltInCategory != -2002000L && (long)elem.Category.BuiltInCategory != -2005028L
                        && (long)elem.Category.BuiltInCategory != -2009514L) || elem.Category.CategoryType == CategoryType.Annotation)
                    {
                        // A listed-category element owned by another view, or by no view, goes
                        // into neither list.
                        if (elem.OwnerViewId == vpId)
                            DetailElemIds.Add(elem.Id);
                    }
                    else
                    {
                        MoveElemIds.Add(elem.Id);
                        SelElemIds.Add(elem.Id);
                    }
                }
                else
                {
                    // The same set plus the first value: in 3D mode everything in it, or any
                    // annotation element, is left out rather than grouped as detail.
                    if (!((long)elem.Category.BuiltInCategory != -2006000L && (long)elem.Category.BuiltInCategory != -2000260L
                        && (long)elem.Category.BuiltInCategory != -2000480L && (long)elem.Category.BuiltInCategory != -2000460L
                        && (long)elem.Category.BuiltInCategory != -2005001L && (long)elem.Category.BuiltInCategory != -2005013L
                        && (long)elem.Category.BuiltInCategory != -2005022L && (long)elem.Category.BuiltInCategory != -2005009L
                        && (long)elem.Category.BuiltInCategory != -2000150L && (long)elem.Category.BuiltInCategory != -2000051L
                        && (long)elem.Category.BuiltInCategory != -2000265L && (long)elem.Category.BuiltInCategory != -2000450L
                        && (long)elem.Category.BuiltInCategory != -2005029L && (long)elem.Category.BuiltInCategory != -2005003L
                        && (long)elem.Category.BuiltInCategory != -2005004L && (long)elem.Category.BuiltInCategory != -2002000L
                        && (long)elem.Category.BuiltInCategory != -2005028L && (long)elem.Category.BuiltInCategory != -2009514L)
                        || elem.Category.CategoryType == CategoryType.Annotation)
                        return;

                    MoveElemIds.Add(elem.Id);
                    SelElemIds.Add(elem.Id);
                }
            }
        }

        /// <summary>
        /// Returns a boxed bool: true when the category is in this listed set or is an annotation
        /// type. The set is a subset of the one in AddPassedElements, so some elements treated as
        /// non-detail here can still be routed to details there. Category must be non-null; the
        /// caller checks that first.
        /// </summary>
        private static object IsDetailElement(Element elem)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(IsDetailElement)}");
            checked
            {
                if (!((long)elem.Category.BuiltInCategory != -2006000L && (long)elem.Category.BuiltInCategory != -2000260L && (long)elem.Category.BuiltInCategory != -2000480L
                    && (long)elem.Category.BuiltInCategory != -2000460L && (long)elem.Category.BuiltInCategory != -2005001L && (long)elem.Category.BuiltInCategory != -2005013L
                    && (long)elem.Category.BuiltInCategory != -2005022L && (long)elem.Category.BuiltInCategory != -2005009L && (long)elem.Category.BuiltInCategory != -2000150L
                    && (long)elem.Category.BuiltInCategory != -2000051L && (long)elem.Category.BuiltInCategory != -2000265L && (long)elem.Category.BuiltInCategory != -2000450L
                    && (long)elem.Category.BuiltInCategory != -2005029L && (long)elem.Category.BuiltInCategory != -2005003L && (long)elem.Category.BuiltInCategory != -2005004L) || elem.Category.CategoryType == CategoryType.Annotation)
                    return true;
                return false;
            }
        }

        #endregion GetScopeBoxElems(Document doc, ScopeBoxOpt sbo, List<WorksetPreview> activeWorksets, bool ThreeD, List<ElementId> DetailElemIds, ViewModel vp, List<ElementId> MoveElemIds, List<ElementId> SelElemIds, WorkSetSaves wss)

        /// <summary>
        /// Chooses the condition whose target point sets the translation. Among scope boxes that
        /// strictly enclose sbo in X and Y, the one with the largest Area is taken and its first
        /// condition is used. Example: nested boxes A inside B inside C give C's first condition
        /// for A. Without an enclosing box, or when any of that condition's four planes is null,
        /// sboc is returned.
        /// </summary>
        private static object GetParentScopeBox(ScopeBoxOpt sbo, List<ScopeBoxOpt> ScopeBoxOptsSmallToLarge, ScopeBoxOptCond sboc)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(GetParentScopeBox)}");
            ScopeBoxOptCond pSboc;
            List<ScopeBoxOpt> list = ScopeBoxOptsSmallToLarge.Where((ScopeBoxOpt w) => w.bb != null && sbo.bb != null && sbo.bb.Min.X > w.bb.Min.X && sbo.bb.Max.X < w.bb.Max.X && sbo.bb.Min.Y > w.bb.Min.Y && sbo.bb.Max.Y < w.bb.Max.Y).ToList();
            if (list.Count > 0)
            {
                // Sorting by descending Area makes First the outermost container, not the nearest
                // one.
                List<ScopeBoxOptCond> conditions = list.OrderByDescending((ScopeBoxOpt f) => f.Area).ToList().First().Conditions.ToList();
                var Conditions = conditions;
                pSboc = Conditions.Select((ScopeBoxOptCond sbocTmp) => sbocTmp).ToList().First();
                if (pSboc.ToPlane1 == null || pSboc.ToPlane2 == null || pSboc.FromPlane1 == null || pSboc.FromPlane2 == null)
                    pSboc = sboc;
            }
            else
                pSboc = sboc;
            return pSboc;
        }

        /// <summary>
        /// Returns a boxed bool: true as soon as one of the dimension's references points at rpId,
        /// or, when rpRefStable is given, has an identical stable representation string. Conversion
        /// failures on a reference are logged and that reference is skipped.
        /// </summary>
        public static object HasReferencePlane(Document doc, Dimension d, ElementId rpId, string rpRefStable)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(HasReferencePlane)}");
            checked
            {
                if (d.References == null)
                    return false;

                var found = false;
                var refArray = d.References;
                // References are indexed from 0 to Size − 1; an empty array runs the loop zero
                // times and returns false.
                var loopTo = refArray.Size - 1;
                for (int i = 0; i <= loopTo; i++)
                {
                    var r = refArray.get_Item(i);
                    if (r == null)
                        continue;

                    // Direct match by ElementId (preferred when available)
                    if (r.ElementId != null && r.ElementId == rpId)
                    {
                        found = true;
                        break;
                    }

                    // If not a direct ElementId match, but stable reps are provided, try matching via stable rep
                    if (rpRefStable != null)
                    {
                        try
                        {
                            var refStable = r.ConvertToStableRepresentation(doc);
                            if (string.Equals(refStable, rpRefStable, StringComparison.Ordinal))
                            {
                                found = true;
                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            Logger.LogWarning(rpRefStable + " : Failed to convert reference to stable representation.");
                            ProjectData.ClearProjectError();
                        }
                    }
                }

                return found;
            }
        }

        /// <summary>
        /// True for a ReferencePlane or for any element in the OST_CLines category. An element with
        /// a null category always returns false, even if it is a ReferencePlane.
        /// </summary>
        public static bool IsReferencePlane(Element elem)
        {
            if (elem == null)
                return false;

            // Defensive: Category and its Id can be null for very rare elements (e.g., unsupported types)
            BuiltInCategory idAsBuiltInCategory = default;
            if (elem.Category != null)
            {
                var id = elem.Category.Id.Value;
                idAsBuiltInCategory = (BuiltInCategory)id;

                if (elem is ReferencePlane || idAsBuiltInCategory == BuiltInCategory.OST_CLines)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Reads the saved group entry list from the project information element, using the current
        /// schema and falling back to the old one. On success it fills both ref outputs. It returns
        /// false when neither schema has data or the "Groups" field can't be read.
        /// </summary>
        private static bool TryGetSavedGroupEntries(Document doc, ref IElementDao pGroupInfoDao, ref IList<Entity> savedEntries)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(TryGetSavedGroupEntries)}");
            bool result;
            var schema = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();
            // First throws if no project information element is found; that exception is not
            // caught here.
            Element first = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_ProjectInformation).First();
            pGroupInfoDao = ElementDaoFactory.Create(first);
            IEntityDao entityDao = pGroupInfoDao.GetEntity(schema);
            // The old schema is tried only when the current one holds no valid entity, so data
            // under the current schema always wins.
            if (!entityDao.IsValid())
            {
                Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(TryGetSavedGroupEntries)}: New schema not found — trying old schema.");
                entityDao = pGroupInfoDao.GetEntity(SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old());
            }
            if (!entityDao.IsValid())
            {
                Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(TryGetSavedGroupEntries)}: No schema data found — nothing to recover.");
                result = false;
            }
            else
            {
                try
                {
                    savedEntries = entityDao.Get<IList<Entity>>("Groups");
                    Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(TryGetSavedGroupEntries)}: Read {savedEntries.Count} saved group entries.");
                    result = true;
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(TryGetSavedGroupEntries)}: Could not read Groups from schema. Error: {ex2.Message}");
                    result = false;
                    ProjectData.ClearProjectError();
                }
            }
            return result;
        }

        /// <summary>
        /// Returns true when any saved entry's GroupID no longer resolves to a valid element, or
        /// when reading an entry throws. An empty list returns false, so recovery is skipped.
        /// </summary>
        private static bool HasStaleGroupIds(Document doc, IList<Entity> savedEntries)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(HasStaleGroupIds)}");
            foreach (Entity entity in savedEntries)
            {
                try
                {
                    long fieldValueRelatedToElementId = SettingTools.GetFieldValueRelatedToElementId(EntityDao.EntityDaoFactory.CreateFromEntity(entity), "GroupID");
                    Element element = doc.GetElement(new ElementId(fieldValueRelatedToElementId));
                    if (element == null || !element.IsValidObject)
                    {
                        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(HasStaleGroupIds)}: Stale group ID detected: {fieldValueRelatedToElementId}.");
                        return true;
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(HasStaleGroupIds)}: Exception reading entry — treating as stale. Error: {ex2.Message}");
                    ProjectData.ClearProjectError();
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Builds the set of names used to recognise GarbeRen groups: the names of all scope boxes
        /// in the document plus each saved GroupName and its strict base name. Unreadable entries
        /// are logged and skipped.
        /// </summary>
        private static HashSet<string> BuildGarbeRenScopeBoxNameSet(Document doc, IList<Entity> savedEntries, PreviewService svc)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(BuildGarbeRenScopeBoxNameSet)}");

            // Source 1: live scope box elements (fast path when scope boxes still exist)
            var scopeBoxNames = new HashSet<string>(
                new FilteredElementCollector(doc)
                    .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                    .ToElements()
                    .Select(e => e.Name));

            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(BuildGarbeRenScopeBoxNameSet)}: Found {scopeBoxNames.Count} live scope box name(s).");

            // Source 2: names read directly from the schema — covers the case where scope box
            // elements were deleted from the model but the schema and groups still remain.
            foreach (Entity entity in savedEntries)
            {
                try
                {
                    IEntityDao dao = EntityDao.EntityDaoFactory.CreateFromEntity(entity);
                    string groupName = dao.Get<string>("GroupName");
                    if (string.IsNullOrEmpty(groupName))
                        continue;
                    scopeBoxNames.Add(groupName);
                    string baseName = svc.BaseTypeNameStrict(groupName);
                    if (!string.IsNullOrEmpty(baseName))
                        scopeBoxNames.Add(baseName);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(BuildGarbeRenScopeBoxNameSet)}: Could not read GroupName from schema entry. Error: {ex2.Message}");
                    ProjectData.ClearProjectError();
                }
            }

            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(BuildGarbeRenScopeBoxNameSet)}: Name set contains {scopeBoxNames.Count} total entries after schema fallback.");
            return scopeBoxNames;
        }

        /// <summary>
        /// Decides whether a group or group type name belongs to this tool by checking it against
        /// the set from BuildGarbeRenScopeBoxNameSet. Null or empty names never match.
        /// </summary>
        private static bool IsGarbeRenGroupName(string name, HashSet<string> scopeBoxNames, PreviewService svc)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(IsGarbeRenGroupName)}: Checking '{name}'.");
            if (string.IsNullOrEmpty(name))
                return false;
            string baseName = svc.BaseTypeNameStrict(name);
            // A match is the exact name, its base name, or a name that starts with a known scope
            // box name followed by "(". Any group named that way is treated as GarbeRen's.
            if (scopeBoxNames.Contains(name) || scopeBoxNames.Contains(baseName))
                return true;
            // Fallback: handles detail-named groups not stripped by BaseTypeNameStrict,
            // e.g. "SB01(Details)" — starts with "SB01(" so caught here.
            return scopeBoxNames.Any(sbName => name.StartsWith(sbName + "("));
        }

        /// <summary>
        /// Ungroups the given groups and then deletes their group types, each step failing per item
        /// without stopping the rest.
        /// </summary>
        private static void UngroupStaleGarbeRenGroups(Document doc, List<Group> garbeRenGroups)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(UngroupStaleGarbeRenGroups)}: Processing {garbeRenGroups.Count} group(s).");
            // Name and type ID are captured before ungrouping, so the second pass does not need to
            // read from groups that ungrouping may have invalidated.
            var groupInfo = new List<(string Name, ElementId TypeId)>();
            foreach (Group group in garbeRenGroups)
            {
                if (group == null || !group.IsValidObject)
                    continue;
                ElementId typeId = group.GroupType != null && group.GroupType.IsValidObject
                    ? group.GroupType.Id
                    : ElementId.InvalidElementId;
                groupInfo.Add((group.Name, typeId));
            }
            // First pass: ungroup — releases Revit's internal element→group ownership so GroupType can be deleted
            foreach (Group group in garbeRenGroups)
            {
                var groupName = "(unknown)";
                try
                {
                    // Groups already made invalid by an earlier iteration are skipped rather than
                    // treated as errors.
                    if (!group.IsValidObject)
                        continue;
                    groupName = group.Name;
                    group.UngroupMembers();
                    Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(UngroupStaleGarbeRenGroups)}: Ungrouped '{groupName}'.");
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(UngroupStaleGarbeRenGroups)}: Could not ungroup '{groupName}'. Error: {ex2.Message}");
                    ProjectData.ClearProjectError();
                }
            }
            // Second pass: delete GroupType definitions — must be a separate loop so all elements
            // are released before Revit checks whether the GroupType is still referenced.
            foreach (var (groupName, typeId) in groupInfo)
            {
                // Groups whose type was missing or invalid when captured have nothing to delete.
                if (typeId == ElementId.InvalidElementId)
                    continue;
                try
                {
                    Element typeElem = doc.GetElement(typeId);
                    if (typeElem != null && typeElem.IsValidObject)
                    {
                        doc.Delete(typeId);
                        Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(UngroupStaleGarbeRenGroups)}: Deleted GroupType for '{groupName}'.");
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(UngroupStaleGarbeRenGroups)}: Could not delete GroupType for '{groupName}'. Error: {ex2.Message}");
                    ProjectData.ClearProjectError();
                }
            }
        }

        /// <summary>
        /// Deletes every group type whose name matches the GarbeRen name set and that has no placed
        /// instance. It runs after UngroupStaleGarbeRenGroups, so types freed by ungrouping are
        /// caught here too.
        /// </summary>
        private static void DeleteOrphanedGarbeRenGroupTypes(Document doc, HashSet<string> scopeBoxNames, PreviewService svc)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(DeleteOrphanedGarbeRenGroupTypes)}");
            // Built once before the loop; a deletion below never adds a new instance, so the set
            // stays accurate during the loop.
            var usedTypeIds = new HashSet<ElementId>(
                new FilteredElementCollector(doc)
                    .OfClass(typeof(Group))
                    .Cast<Group>()
                    .Where(g => g != null && g.IsValidObject && g.GroupType != null)
                    .Select(g => g.GroupType.Id));

            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(DeleteOrphanedGarbeRenGroupTypes)}: {usedTypeIds.Count} GroupType(s) have live instances.");

            // ToList takes a snapshot, so deleting types while iterating does not change the
            // collection being enumerated.
            foreach (GroupType gt in new FilteredElementCollector(doc).OfClass(typeof(GroupType)).Cast<GroupType>().ToList())
            {
                if (gt == null || !gt.IsValidObject)
                    continue;
                string typeName = gt.Name;
                if (!IsGarbeRenGroupName(typeName, scopeBoxNames, svc))
                    continue;
                if (usedTypeIds.Contains(gt.Id))
                    continue;
                try
                {
                    doc.Delete(gt.Id);
                    Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(DeleteOrphanedGarbeRenGroupTypes)}: Deleted orphaned GroupType '{typeName}'.");
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(DeleteOrphanedGarbeRenGroupTypes)}: Could not delete orphaned GroupType '{typeName}'. Error: {ex2.Message}");
                    ProjectData.ClearProjectError();
                }
            }
        }

        /// <summary>
        /// Deletes group types created during this call that no returned group uses and that have
        /// no instance anywhere. Types that existed before the call, or that back a group in grps
        /// or detailGrps, are kept.
        /// </summary>
        private static void CleanupOrphanedNewGroupTypes(Document doc, HashSet<ElementId> preExistingIds, List<Group> grps, List<Group> detailGrps)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(CleanupOrphanedNewGroupTypes)}");
            var successfulTypeIds = new HashSet<ElementId>();
            foreach (var g in grps)
                if (g != null && g.IsValidObject && g.GroupType != null && g.GroupType.IsValidObject)
                    successfulTypeIds.Add(g.GroupType.Id);
            foreach (var g in detailGrps)
                if (g != null && g.IsValidObject && g.GroupType != null && g.GroupType.IsValidObject)
                    successfulTypeIds.Add(g.GroupType.Id);

            // Materialised into a list before the loop, so the deletions below do not change what
            // is being enumerated.
            var allGroupTypeIds = new FilteredElementCollector(doc)
                .OfClass(typeof(GroupType))
                .Select(gt => gt.Id)
                .ToList();

            int deleted = 0;
            foreach (var id in allGroupTypeIds)
            {
                if (preExistingIds.Contains(id)) continue;
                if (successfulTypeIds.Contains(id)) continue;
                // Instance check per candidate: a new type that some group still uses, even one
                // not returned to the caller, is kept.
                bool hasInstances = new FilteredElementCollector(doc)
                    .OfClass(typeof(Group))
                    .Cast<Group>()
                    .Any(g => g != null && g.IsValidObject && g.GroupType != null && g.GroupType.Id == id);
                if (hasInstances) continue;
                try
                {
                    var gt = doc.GetElement(id);
                    string typeName = gt != null ? gt.Name : "(unknown)";

                    doc.Delete(id);
                    deleted++;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(CleanupOrphanedNewGroupTypes)}: Deleted orphaned GroupType '{typeName}' (Id={id.Value}).");
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception error = ex;
                    Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(CleanupOrphanedNewGroupTypes)}: Could not delete orphaned GroupType Id={id.Value}. Error: {error.Message}");
                    ProjectData.ClearProjectError();
                }
            }
            // The summary is logged only when something was removed; the individual deletions are
            // already logged above.
            if (deleted > 0)
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(CleanupOrphanedNewGroupTypes)}: Cleaned up {deleted} orphaned GroupType(s).");
        }

        /// <summary>
        /// Only the entity under the current schema is checked and deleted; an entity under the old
        /// schema is left as it is.
        /// </summary>
        private static void ClearSolveInPlaceSchema(IElementDao pGroupInfoDao)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(ClearSolveInPlaceSchema)}");
            var schema = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();
            if (pGroupInfoDao.GetEntity(schema).IsValid())
            {
                pGroupInfoDao.DeleteEntity(schema);
                Logger.LogWarning($"{nameof(SolveInPlaceService)}.{nameof(ClearSolveInPlaceSchema)}: Schema cleared.");
            }
            else
            {
                Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(ClearSolveInPlaceSchema)}: Schema already absent — nothing to clear.");
            }
        }

        /// <summary>
        /// Detects and corrects stale state left by a previous failed solve-in-place
        /// operation. Must be called while the GarbeRen transaction group is still open —
        /// if the group has rolled back the transaction context will be unavailable.
        /// </summary>
        /// <param name="doc">The active Revit document.</param>
        public static void RecoverFromStaleSolveState(Document doc)
        {
            Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(RecoverFromStaleSolveState)}");
            IElementDao pGroupInfoDao = null;
            IList<Entity> savedEntries = null;
            // No readable saved data means nothing to recover, and the document is not changed.
            if (!TryGetSavedGroupEntries(doc, ref pGroupInfoDao, ref savedEntries))
                return;

            // Recovery runs only when at least one saved group ID is stale; when every ID is still
            // valid the groups are left untouched.
            if (!HasStaleGroupIds(doc, savedEntries))
            {
                Logger.LogDebug($"{nameof(SolveInPlaceService)}.{nameof(RecoverFromStaleSolveState)}: All saved group IDs are valid — no recovery needed.");
                return;
            }

            Logger.LogTrace($"{nameof(SolveInPlaceService)}.{nameof(RecoverFromStaleSolveState)}: Detected stale group IDs — attempting recovery.");
            var svc = new PreviewService();
            var scopeBoxNames = BuildGarbeRenScopeBoxNameSet(doc, savedEntries, svc);
            // Groups are matched by name alone, using the set built above, so any group whose name
            // matches a live scope box name is included.
            var garbeRenGroups = new FilteredElementCollector(doc)
                .OfClass(typeof(Group))
                .Cast<Group>()
                .Where(g => g != null && g.IsValidObject && IsGarbeRenGroupName(g.Name, scopeBoxNames, svc))
                .ToList();
            Logger.LogTrace($"{nameof(SolveInPlaceService)}.{nameof(RecoverFromStaleSolveState)}: {(garbeRenGroups.Count == 0 ? "No GarbeRen groups found — clearing schema only." : $"Cleaning up {garbeRenGroups.Count} stale group(s).")}");
            // A single subtransaction makes ungrouping, type deletion and clearing the schema
            // commit together into the enclosing transaction. An exception before Commit leaves
            // the subtransaction uncommitted.
            using (var st = new SubTransaction(doc))
            {
                st.Start();
                // Ungrouping must come before type deletion, so that the types are no longer used
                // by any instance when DeleteOrphanedGarbeRenGroupTypes checks them.
                UngroupStaleGarbeRenGroups(doc, garbeRenGroups);
                DeleteOrphanedGarbeRenGroupTypes(doc, scopeBoxNames, svc);
                // Clearing the stored entity last means a later call finds no entries and does not
                // repeat the recovery.
                ClearSolveInPlaceSchema(pGroupInfoDao);
                st.Commit();
            }
        }

    }
}
