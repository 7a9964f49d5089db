/*
 * Solves a partial "solve in place" preview for chosen scope boxes, and tidies group types after a
 * paste. SolveInPlacePartial runs everything inside one Transaction with a SubTransaction. It
 * gathers the non-view worksets and splits the scope box options into those for the selection and
 * the rest. If any options remain, it builds grouped geometry in a nested SubTransaction, then
 * copies and saves the groups and sets the GarbeRenAvailable flags. NormalizePastedGroupTypes
 * moves each pasted group onto the type that already has its base name, then deletes group types
 * that have no base name and no instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.SolveInPlace;
using GarbeRen.Revit.UI.Controls.StatusBar;

namespace GarbeRen.Revit;

public static partial class SolveTools
{
    /// <summary>
    /// The ref msg given to GetScopeBoxes and CreateGroupedGeometry is this method's own copy of
    /// the string, so the caller never sees the new text.
    /// </summary>
    public static void SolveInPlacePartial(
        UIApplication uiapp,
        Document doc,
        string lspecfile,
        List<Element> SelElems,
        bool _3D,
        bool _3D_Active,
        bool _3D_SelViews,
        bool _3D_Plans,
        List<ViewModel> _ViewPlans,
        string msg)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveInPlacePartial)}");

        var TransName = "Solve In Place Partial";

        // The catch below does not rethrow, so both transactions still commit after a failure. Any
        // changes made before the exception stay in the document.
        using (var T_Main = new Transaction(doc, TransName))
        {
            T_Main.Start();

            using (var sTrans = new SubTransaction(doc))
            {
                sTrans.Start();
                string esi = uiapp.Application.Username;

                var worksetNames = default(IList<WorksetPreview>);
                var worksetNamesAll = new List<WorksetPreview>();
                var ScopeBoxOptions = default(List<ScopeBoxOpt>);
                var ScopeBoxOptsOther = default(List<ScopeBoxOpt>);
                ModelPath modelPath = null;
                Workset current;
                IList<Entity> entities;
                List<Group> grpSIPs;
                List<Group> grpNewSIPs;
                List<Element> grpSIPsCrops;
                List<List<ElementId>> grptemp;
                List<XYZ> paxisgrptempMDLs;
                List<XYZ> paxisgrpOldMDLs;

                if (doc.IsWorkshared)
                {
                    // The true argument inverts the filter, so every workset kind except view
                    // worksets is collected.
                    var wkindexclude = new WorksetKindFilter(WorksetKind.ViewWorkset, true);

                    var iterator = new FilteredWorksetCollector(doc).WherePasses(wkindexclude).GetWorksetIterator();
                    var ewsFilter = new List<ElementFilter>();
                    while (iterator.MoveNext())
                    {
                        current = (Workset)iterator.Current;
                        ewsFilter.Add(new ElementWorksetFilter(current.Id));
                        worksetNamesAll.Add(current);
                    }
                    var lecFilter = new LogicalOrFilter(ewsFilter);
                    var fec = new FilteredElementCollector(doc).WhereElementIsNotElementType().WherePasses(lecFilter);

                    // Drops the workset that holds the scope box option parameter from the list
                    // passed to CreateGroupedGeometry. In a non-workshared document the list stays
                    // empty.
                    worksetNamesAll = worksetNamesAll.Where(w => w.Id != PMWorksetsManage.GetSharedParameterWorksetId(doc, "LSpec_SolveInPlace_ScopeBoxOption")).Select(w => w).ToList();
                }

                try
                {
                    ScopeBoxOptions = OptionTools.GetScopeBoxOptions(doc, SelElems);
                    List<ScopeBoxOpt> ScopeBoxOptionsDoc = OptionTools.GetScopeBoxOptions(doc);
                    // Keeps the document's options that are not among the selection's options.
                    // Both Contains and Except use ScopeBoxOpt equality.
                    ScopeBoxOptsOther = ScopeBoxOptionsDoc.Except(ScopeBoxOptionsDoc.Where(o => ScopeBoxOptions.Contains(o))).ToList();
                    GetScopeBoxes(doc, null, ScopeBoxOptions, ScopeBoxOptionsDoc, ScopeBoxOptsOther, TransName, _ViewPlans, ref msg);
                    // Sorts by ascending area. For example, areas 40, 10 and 25 are handled in the
                    // order 10, 25, 40.
                    var ScopeBoxOptions2 = ScopeBoxOptions.OrderBy(sbo => sbo.Area).ToList();
                    if (ScopeBoxOptions2.Any())
                    {
                        grpSIPs = new List<Group>();
                        grpNewSIPs = new List<Group>();
                        grpSIPsCrops = new List<Element>();
                        grptemp = new List<List<ElementId>>();
                        paxisgrptempMDLs = new List<XYZ>();
                        paxisgrpOldMDLs = new List<XYZ>();
                        entities = default;
                        SchemaDto ssipgrps = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();
                        var projinfo = new FilteredElementCollector(doc);
                        var t0rp = new XYZ(0, 0, 0);
                        projinfo.OfCategory(BuiltInCategory.OST_ProjectInformation);
                        // Yields null if the document has no Project Information element, and that
                        // null then goes to SaveGroups.
                        var pinfo = projinfo.ElementAtOrDefault(0);

                        // Called before the nested SubTransaction opens, so its changes are not
                        // rolled back with the geometry step.
                        SolveInPlaceService.RecoverFromStaleSolveState(doc);

                        using (var sTrans2 = new SubTransaction(doc))
                        {
                            sTrans2.Start();
                            // The empty lists created above are passed in here and then read by
                            // CopyGroups and SaveGroups, so they must stay the same instances.
                            SolveInPlaceService.CreateGroupedGeometry(doc, ScopeBoxOptions2, null, grpSIPs, grpNewSIPs, grptemp, paxisgrpOldMDLs, paxisgrptempMDLs, _3D, TransName, _ViewPlans, ref msg, worksetNamesAll);
                            sTrans2.Commit();
                        }

                        grpSIPsCrops = CopyGroups(doc, grpSIPs, grptemp, paxisgrpOldMDLs);

                        // entities is still default (null) at this point.
                        SaveGroups(doc, grpSIPs, grpNewSIPs, grpSIPsCrops, ssipgrps, entities, pinfo);
                        // These flags are set only on this success path. The else branch and the
                        // catch clear IsSIP instead.
                        GarbeRenAvailable.IsSIP = true;
                        GarbeRenAvailable.IsSIPMode = "Scope Box Partial Preview";
                    }
                    else
                    {
                        GarbeRenAvailable.IsSIP = false;
                        // Here GetScopeBoxes left no option for the selected elements, so no
                        // geometry is built.
                        msg = "The selected scope boxes are not suitable for solving in place partial. Please select different scope boxes.";
                        MessageBox.Show(msg, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                        Logger.LogWarning("No suitable scope boxes were found to solve in place partial");
                    }
                }
                catch (Exception ex)
                {
                    GarbeRenAvailable.IsSIP = false;
                    Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("solving in place partial");
                    Logger.LogError(function: "SolveInPlacePartial", ex: ex);
                }

                sTrans.Commit();
            }
            T_Main.Commit();
        }
        // Runs after both transactions are disposed, whether the solve succeeded, found nothing or
        // threw inside the try.
        var lscmd = new ShowSolveInPlacePartialBarCommand();
        lscmd.HideOptBar();
    }

    /// <summary>
    /// Runs in two passes. Pass (a) retypes instances, and pass (b) deletes the types that pass (a)
    /// left unused.
    /// </summary>
    private static void NormalizePastedGroupTypes(Document doc, ICollection<ElementId> newIds)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(NormalizePastedGroupTypes)}");
        var svc = new PreviewService();

        // Ids that no longer resolve, or that resolve to something other than a Group, are
        // dropped. If none remain, neither pass runs.
        var newGroups = newIds.Select(id => doc.GetElement(id) as Group).Where(g => g != null).ToList();
        if (newGroups.Count == 0) return;

        // (a) attach each pasted instance to an existing type carrying its base name
        var allGroupTypes = new FilteredElementCollector(doc).OfClass(typeof(GroupType)).Cast<GroupType>().ToList();
        foreach (var g in newGroups)
        {
            var gt = g.GroupType;
            var live = gt.Name;
            var target = svc.BaseTypeNameStrict(live);
            // An instance whose type name already equals its strict base name, compared ordinally,
            // is left alone.
            if (string.Compare(target, live, StringComparison.Ordinal) == 0) continue;
            // Matches on the exact name from the list collected before this loop. If no type with
            // the base name exists, the instance keeps its current type.
            var taken = allGroupTypes.FirstOrDefault(t => t.Name == target);
            if (taken == null) continue;
            // A failed ChangeTypeId is ignored, so that instance keeps its pasted type and pass
            // (b) will not delete that type.
            try { g.ChangeTypeId(taken.Id); } catch { }
        }

        // (b) delete group types whose name differs from their base name and that no instance uses
        var allGroupTypes2 = new FilteredElementCollector(doc).OfClass(typeof(GroupType)).Cast<GroupType>().ToList();
        // Types are collected again after pass (a), so retyped instances no longer count as users
        // of their old types.
        foreach (var t in allGroupTypes2)
        {
            if (string.Compare(svc.BaseTypeNameStrict(t.Name), t.Name, StringComparison.Ordinal) == 0) continue;
            // Scans every group in the document for each candidate type, so the cost grows with
            // types times groups.
            var used = new FilteredElementCollector(doc).OfClass(typeof(Group)).Cast<Group>().Any(g => g.GroupType.Id == t.Id);
            if (!used)
                try { doc.Delete(t.Id); } catch (Exception ex) { Logger.LogWarning(ex); }
        }
    }
}
