using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Events;
using GarbeRen.Revit.Events.SolveToolsTDO.SolveInPlace;
using GarbeRen.Revit.Events.SolveToolsTDO.SolveInPlacePartial;
using GarbeRen.Revit.Events.SolveToolsTDO.SolveTools;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Application = Autodesk.Revit.ApplicationServices.Application;

namespace GarbeRen.Revit
{
    public static partial class SolveTools
    {
        // this subroutine solve's in place. it takes different arguments than the other ones below.
        // this function is the one that should be modified in order to change the behaviours of solve in place.
        public static void SolveInPlace(
            UIApplication uiapp,
            Document doc,
            string lspecfile,
            List<OptSel> OptSels,
            bool _3D,
            bool _3D_Active,
            bool _3D_SelViews,
            bool _3D_Plans,
            List<ViewModel> _ViewPlans,
            string msg)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveInPlace)}");
            var transactionName = "Solve In Place Preview";
            using var transaction = new Transaction(doc, transactionName);
            transaction.Start();
            {
                using var subtransactions = new SubTransaction(doc);
                subtransactions.Start();
                {
                    var eut = uiapp.Application.Username;
                    IList<WorksetPreview>? wsetlist = null;
                    var filteredwsetlist = new List<WorksetPreview>();
                    ModelPath wsetPath = null;
                    if (doc.IsWorkshared)
                    {
                        var wkindfilter = new WorksetKindFilter(WorksetKind.UserWorkset);
                        var filteredwsetcollect = new FilteredWorksetCollector(doc).WherePasses(wkindfilter);
                        var filteredwsetIter = filteredwsetcollect.GetWorksetIterator();
                        var filterslist = new List<ElementFilter>();
                        Workset wsetprev;
                        while (filteredwsetIter.MoveNext())
                        {
                            wsetprev = filteredwsetIter.Current;
                            filterslist.Add(new ElementWorksetFilter(wsetprev.Id));
                            filteredwsetlist.Add(wsetprev);
                        }

                        // Apply a filter for all user worksets
                        var logfilt = new LogicalOrFilter(filterslist);
                        var collect = new FilteredElementCollector(doc).WhereElementIsNotElementType().WherePasses(logfilt);

                        // The workset whose name equals the current user name is dropped from the
                        // list handed to CreateGroupedGeometry. In a document that is not
                        // workshared the list stays empty.
                        filteredwsetlist = filteredwsetlist.Where(w => w.Name != eut).ToList();
                    }

                    try
                    {
                        var ScopeBoxOptsALL = OptionTools.GetScopeBoxOptions(doc, null, null, OptSels, true);
                        var scopeBoxOpts = OptionTools.GetScopeBoxOptions(doc);
                        // This is every scope box option minus those that match the chosen option
                        // rules. The two calls return separate objects, so they are matched by
                        // element Id rather than by reference.
                        var ScopeBoxOptsThatDoNotFollowRules = scopeBoxOpts.Except(scopeBoxOpts.Where(so => ScopeBoxOptsALL.Any(sbo => sbo.SObElem.Id == so.SObElem.Id))).ToList();
                        // The transaction name doubles as the SolveType, so it must stay equal to
                        // the "Solve In Place Preview" case text in GetScopeBoxes, or no filtering
                        // runs. The rule-following list goes into the ScopeBoxOpts parameter and
                        // the full list into AllScopeBoxOpts.
                        GetScopeBoxes(doc, OptSels, ScopeBoxOptsALL, scopeBoxOpts, ScopeBoxOptsThatDoNotFollowRules, transactionName, _ViewPlans, ref msg);
                        // Options are ordered smallest area first before the grouped geometry is
                        // built.
                        var sortedScopeBoxOpts = ScopeBoxOptsALL.OrderBy(sbo => sbo.Area).ToList();
                        // GroupsAll contains a copy of the groups and their corresponding detail groups
                        var GroupsAll = new List<Group>();
                        // Original Groups contains a copy of the Original Groups
                        var OriginalGroups = new List<Group>();
                        // These are the Temporary Groups, need these to later be deleted
                        var TempGrps = new List<Element>();
                        // List of list of the elementids that make up the groups
                        var listOfGrps = new List<List<ElementId>>();
                        // A List of X,Y,Z Translations
                        var Translations = new List<XYZ>();
                        var origin = new List<XYZ>();
                        // List of GarbeRenSolveInPlaceGroups - Translations, original and copy groups
                        IList<Entity> entGrps = null;
                        var myGroups = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();
                        var projectinformation = new FilteredElementCollector(doc);
                        var origininfo = new XYZ(0, 0, 0);
                        projectinformation.OfCategory(BuiltInCategory.OST_ProjectInformation);
                        // The stored group records are attached to the first project information
                        // element found.
                        var projectinformationElem = projectinformation.ElementAtOrDefault(0);
                        // Recover from a prior failed SIP run before starting a fresh subtransaction.
                        SolveInPlaceService.RecoverFromStaleSolveState(doc);
                        // If CreateGroupedGeometry throws, this subtransaction is disposed without
                        // a commit and its changes are rolled back.
                        using (var subtrans = new SubTransaction(doc))
                        {
                            subtrans.Start();
                            {
                                SolveInPlaceService.CreateGroupedGeometry(doc, sortedScopeBoxOpts, OptSels, GroupsAll, OriginalGroups, listOfGrps, Translations, origin, _3D, transactionName, _ViewPlans, ref msg, filteredwsetlist);
                                subtrans.Commit();
                            }
                        }

                        // The copy runs only after the geometry subtransaction has committed, so
                        // the grouped elements and translations it reads already exist.
                        var copiedGrps = CopyGroups(doc, GroupsAll, listOfGrps, Translations);

                        var pGroupInfo = projectinformationElem;
                        // OriginalGroups is passed as the detailGrps parameter, and both of those
                        // lists are stored with IsOriginal=true.
                        SaveGroups(doc, GroupsAll, OriginalGroups, copiedGrps, myGroups, entGrps, pGroupInfo);

                        // The preview flags are set only when every step above finished without
                        // throwing; the catch clears IsSIP instead.
                        GarbeRenAvailable.IsSIP = true;
                        GarbeRenAvailable.IsSIPMode = "Scope Box Preview";
                    }
                    catch (Exception ex)
                    {
                        GarbeRenAvailable.IsSIP = false;
                        Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("solving in place preview");
                        Logger.LogError(nameof(SolveInPlace), ex);
                    }
                }
                // The catch above swallows failures, so this commit and the transaction commit
                // below run whether or not the preview succeeded.
                subtransactions.Commit();
            }
            transaction.Commit();
        }

        // Collects the views of the scope box options and filters them by SolveType:
        //   "Solve In Place Preview"  — removes the options that lie inside a scope box of
        //                               ScopeBoxOptsThatDoNotFollowRules.
        //   "Solve In Place Partial"  — marks the options that enclose a smaller scope box as isParent=true.
        public static void GetScopeBoxes(
            Document doc,
            List<OptSel> OptSels,
            List<ScopeBoxOpt> ScopeBoxOpts,
            List<ScopeBoxOpt> AllScopeBoxOpts,
            List<ScopeBoxOpt> ScopeBoxOptsThatDoNotFollowRules,
            string SolveType,
            List<ViewModel> ViewPlans,
            ref string msg)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(GetScopeBoxes)}");
            try
            {
                // If either lookup throws, the user is warned and filtering still goes ahead with
                // whatever views were collected.
                OptionTools.GetScopeBoxOptionViews(doc, ScopeBoxOpts, null);
                OptionTools.GetScopeBoxOptionViews(doc, ScopeBoxOptsThatDoNotFollowRules, null);
            }
            catch (Exception ex)
            {
                msg = $"Unable To locate all scopeboxes. To ensure GarbeRen Is collecting correct data make sure that there are no spelling errors In Option rules In scopebox options";
                System.Windows.MessageBox.Show(msg, "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                Logger.LogWarning(ex);
            }
            try
            {
                // A null SolveType becomes "", which matches no case. Any unknown name also leaves
                // the options unfiltered and unmarked.
                switch (SolveType ?? "")
                {
                    case "Solve In Place Preview":
                        {
                            // SIP will now include all scope boxes where the scope boxes follow use-set option rules & area option rules and where the scopebox is not under an enclosing scopebox that does not follow the rule
                            // ScopeBoxOptsThatDoNotFollowRules = scopebox options for all scopebox options rules regardless of use-sets and
                            // area options that use the rule name at the view level
                            var scopeBoxOptsThatDoNotFollowRulesButAreEnclosed = new List<ScopeBoxOpt>();
                            // scopeboxoptsthatdonotfollowrules includes all scopebox options for all scopebox options rules regardless of use-sets and
                            // area options that use the rule name at the view level
                            foreach (var sbofrbe in ScopeBoxOptsThatDoNotFollowRules)
                            {
                                // Options without a bounding box are skipped on both sides, so
                                // they are never removed as enclosed.
                                if (sbofrbe.bb is null)
                                    continue;
                                foreach (var sbo in ScopeBoxOpts)
                                {
                                    if (sbo.bb is null)
                                        continue;
                                    // Enclosure is tested in plan only, with strict inequalities,
                                    // and Z is ignored. With an outer box from (0,0) to (100,100),
                                    // an inner box from (10,10) to (50,50) counts as enclosed, but
                                    // one from (0,10) to (50,50) shares an edge and does not.
                                    if (sbofrbe.bb.Min.X < sbo.bb.Min.X && sbofrbe.bb.Min.Y < sbo.bb.Min.Y && sbofrbe.bb.Max.X > sbo.bb.Max.X && sbofrbe.bb.Max.Y > sbo.bb.Max.Y)
                                        scopeBoxOptsThatDoNotFollowRulesButAreEnclosed.Add(sbo);
                                }
                            }

                            // remove all the scopebox options that meet the use-set and area option rule requirements but are inside another large enclosing scopebox options that does not meet the rule requirements
                            ScopeBoxOpts.RemoveAll(so => scopeBoxOptsThatDoNotFollowRulesButAreEnclosed.Any(sbe => sbe.SObElem.Id == so.SObElem.Id));
                            try { OptionTools.GetFilteredScopeBoxOptElems(doc, ScopeBoxOpts, ScopeBoxOptsThatDoNotFollowRules); }
                            catch (Exception ex)
                            {
                                msg = $"Unable To locate Filtered scopeboxes. To ensure GarbeRen Is collecting correct data make sure that scopebox's are not overlapping";
                                System.Windows.MessageBox.Show(msg, "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                                Logger.LogWarning(ex);
                            }


                            break;
                        }

                    case "Solve In Place Partial":
                        {
                            var sortedScopeBoxOpts = ScopeBoxOpts.OrderBy(sbo => sbo.Area).ToList();
                            var sortedScopeBoxOptsThatDoNotFollowRules = ScopeBoxOptsThatDoNotFollowRules.OrderBy(sbo => sbo.Area).ToList();
                            // this loop is intended to find the scope boxes that are the parent scope boxes. this is done by going through each scope box and checking if it is inside the bounding box of another scope box which is bigger than it
                            // scopeboxoptsthatdonotfollowrules includes all scopebox options for all scopebox (not just those that meet the use-set and area option rules).
                            foreach (var sbofrbe in sortedScopeBoxOptsThatDoNotFollowRules)
                            {
                                // Options without a bounding box can neither mark a parent nor be
                                // marked as one.
                                if (sbofrbe.bb is null)
                                    continue;
                                foreach (var sbo in sortedScopeBoxOpts)
                                {
                                    if (sbo.bb is null)
                                        continue;
                                    // The roles are the reverse of the preview case: here sbofrbe
                                    // is the smaller, inner box and sbo is the outer one that gets
                                    // marked. The strict area test means two boxes of equal area
                                    // never mark each other.
                                    if (sbofrbe.Area < sbo.Area && sbofrbe.bb.Min.X > sbo.bb.Min.X && sbofrbe.bb.Min.Y > sbo.bb.Min.Y && sbofrbe.bb.Max.X < sbo.bb.Max.X && sbofrbe.bb.Max.Y < sbo.bb.Max.Y)
                                    {
                                        // This loop only ever sets isParent to true and never
                                        // clears it.
                                        sbo.isParent = true;
                                    }
                                }
                            }

                            try { OptionTools.GetFilteredScopeBoxOptElemsForPartial(doc, ScopeBoxOpts, ScopeBoxOptsThatDoNotFollowRules); }
                            catch (Exception ex)
                            {
                                msg = $"Unable to locate Filtered scopeboxes. To ensure GarbeRen is collecting correct data make sure that scopebox's are not overlapping";
                                System.Windows.MessageBox.Show(msg, "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                                Logger.LogWarning(ex);
                            }

                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("getting scope boxes");
                Logger.LogError(nameof(GetScopeBoxes), ex);
            }
        }

        // Copies each list of group elements, together with any attached parent element, by its
        // translation and returns the copied groups.
        public static List<Group> CopyGroups(Document doc, List<Group> grps, List<List<ElementId>> listOfGrps, List<XYZ> Translations)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(CopyGroups)}");
            var unionOfGroups = new List<Group>();
            using (var subTransaction = new SubTransaction(doc))
            {
                subTransaction.Start();
                for (int i = 0; i < listOfGrps.Count; i++)
                {
                    try
                    {
                        var elementsToCopy = new List<ElementId>();
                        foreach (var grpItemId in listOfGrps[i])
                        {
                            var candidate = doc.GetElement(grpItemId);
                            // Element could have been deleted if this is a re-Sip
                            if (candidate is null || !candidate.IsValidObject)
                            {
                                Logger.LogWarning($"{nameof(SolveTools)}.{nameof(CopyGroups)}: Element {grpItemId} at index {i} is no longer valid — skipping.");
                                continue;
                            }

                            elementsToCopy.Add(grpItemId);
                            if (candidate is Group candidateIsGroup && candidateIsGroup.AttachedParentId != ElementId.InvalidElementId)
                            {
                                // Any group that has an attached parent must have the parent element for the copy to succeed
                                var grpItemParent = doc.GetElement(candidateIsGroup.AttachedParentId);
                                if (grpItemParent is not null && grpItemParent.IsValidObject)
                                {
                                    // Several groups in one list can share the same attached
                                    // parent. The Contains check adds the parent only once.
                                    if (!elementsToCopy.Contains(candidateIsGroup.AttachedParentId))
                                        elementsToCopy.Add(candidateIsGroup.AttachedParentId);
                                }
                            }
                        }

                        // An index with nothing valid to copy is skipped before CopyElements,
                        // which would otherwise be called with an empty collection.
                        if (elementsToCopy.Count == 0)
                        {
                            Logger.LogWarning($"{nameof(SolveTools)}.{nameof(CopyGroups)}: No valid elements to copy at index {i} — skipping.");
                            continue;
                        }

                        ICollection<ElementId>? copiedIds = null;
                        try
                        {
                            // Each copy runs in its own subtransaction, so a failed CopyElements
                            // is rolled back when it is disposed. Only that index is lost, and the
                            // outer subtransaction carries on with the next one.
                            using (var copySubTrans = new SubTransaction(doc))
                            {
                                copySubTrans.Start();
                                // listOfGrps and Translations are parallel by index: listOfGrps[i]
                                // is moved by Translations[i]. If Translations is shorter, the
                                // outer catch logs and skips that index.
                                copiedIds = ElementTransformUtils.CopyElements(doc, elementsToCopy, Translations[i]);
                                copySubTrans.Commit();
                            }
                        }
                        catch (Exception copyEx)
                        {
                            Logger.LogWarning($"{nameof(SolveTools)}.{nameof(CopyGroups)}: CopyElements failed at index {i}. Error: {copyEx.Message}");
                            continue;
                        }

                        // Regeneration runs after the copy subtransaction commits and before the
                        // pasted group types are normalized.
                        doc.Regenerate();
                        NormalizePastedGroupTypes(doc, copiedIds);

                        if (copiedIds is not null)
                        {
                            foreach (var copiedId in copiedIds)
                            {
                                var copiedElem = doc.GetElement(copiedId);
                                // Only copied Group elements are returned. Copied attached parents
                                // and other elements stay in the model but are left out of the
                                // result.
                                if (copiedElem is Group copiedGroup && copiedGroup.IsValidObject)
                                    unionOfGroups.Add(copiedGroup);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning($"{nameof(SolveTools)}.{nameof(CopyGroups)}: Unable to copy group at index {i}. Error: {ex.Message}");
                    }
                }
                subTransaction.Commit();
            }

            // Skipped or failed indices add nothing, so this list does not line up by index with
            // listOfGrps.
            return unionOfGroups;
        }

        // Saves one GarbeRenSolveInPlaceGroup entity per valid group to the project information element.
        //   1. grps         — IsOriginal=true
        //   2. detailGrps   — IsOriginal=true
        //   3. copiedGrps   — IsOriginal=false
        public static void SaveGroups(
            Document doc,
            List<Group> grps,
            List<Group> detailGrps,
            List<Group> copiedGrps,
            SchemaDto myGroups,
            IList<Entity> entGrps,
            Element pGroupInfo)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SaveGroups)}");
            using (var subTransaction = new SubTransaction(doc))
            {
                {
                    subTransaction.Start();
                    {
                        var entGroupList = new List<Entity>();
                        foreach (var grp in grps)
                        {
                            // Null or deleted groups are skipped without logging, so the stored
                            // list can be shorter than the three inputs combined.
                            if (grp is null || !grp.IsValidObject)
                                continue;

                            // Each group becomes one sub-entity holding its element id value, its
                            // name and whether it is an original or a copy.
                            var entGroups = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.GarbeRenSolveInPlaceGroupSchema());
                            entGroups.Set("GroupID", grp.Id.Value);
                            entGroups.Set("GroupName", grp.Name);
                            entGroups.Set("IsOriginal", true);
                            entGroupList.Add(entGroups.WrappedObject);
                        }

                        foreach (var grp in detailGrps)
                        {
                            if (grp is null || !grp.IsValidObject)
                                continue;

                            var entGroups = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.GarbeRenSolveInPlaceGroupSchema());
                            entGroups.Set("GroupID", grp.Id.Value);
                            entGroups.Set("GroupName", grp.Name);
                            entGroups.Set("IsOriginal", true);
                            entGroupList.Add(entGroups.WrappedObject);
                        }

                        foreach (var grp in copiedGrps)
                        {
                            if (grp is null || !grp.IsValidObject)
                                continue;

                            var entGroups = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.GarbeRenSolveInPlaceGroupSchema());
                            entGroups.Set("GroupID", grp.Id.Value);
                            entGroups.Set("GroupName", grp.Name);
                            entGroups.Set("IsOriginal", false);
                            entGroupList.Add(entGroups.WrappedObject);
                        }

                        entGrps = entGroupList;
                        var projinfoDao = ElementDaoFactory.Create(pGroupInfo);
                        // Any existing record is deleted before the new one is set, so each run
                        // replaces the stored group list rather than adding to it.
                        if (projinfoDao.GetEntity(myGroups).IsValid())
                            projinfoDao.DeleteEntity(myGroups);
                        var entityDao = EntityDao.EntityDaoFactory.CreateFromSchema(myGroups);
                        entityDao.Set("Groups", entGrps);
                        projinfoDao.SetEntity(entityDao);
                        subTransaction.Commit();
                    }
                }
            }
        }
    }
}
