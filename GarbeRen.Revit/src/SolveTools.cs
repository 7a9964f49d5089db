/*
 * Runs a partial solve in place on a Revit document. Inside one transaction and subtransaction it
 * first finds the user worksets that hold elements. It then works out scope box options for the
 * selected elements and builds grouped geometry for each scope box, smallest first. Finally it
 * copies and saves those groups and sets the shared GarbeRenAvailable flags that mark a preview as
 * active. Errors are logged and flagged rather than rethrown, and the option bar is hidden once
 * the transaction closes. A separate helper rebinds pasted groups to their base group type and
 * deletes versioned group types that no group still uses.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using static GarbeRen.Common.Tools;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.SolveInPlace;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit
{
    public sealed partial class SolveTools
    {
        /// <summary>
        /// msg is passed by value, so the messages written into it here and by GetScopeBoxes never
        /// reach the caller. Both transaction levels are committed even when the try block catches
        /// an exception, so whatever was done before the failure is kept.
        /// </summary>
        public static void SolveInPlacePartial(UIApplication uiapp, Document doc, string lspecfile, List<Element> SelElems, bool _3D, bool _3D_Active, bool _3D_SelViews, bool _3D_Plans, List<ViewModel> _ViewPlans, string msg)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveInPlacePartial)}");
            string trnName = "Solve In Place Partial";
            ShowSolveInPlacePartialBarCommand optBar;
            using (var tr = new Transaction(doc, trnName))
            {
                tr.Start();
                using (SubTransaction st = new SubTransaction(doc))
                {
                    st.Start();
                    string esi = uiapp.Application.Username;
                    IList<WorksetPreview> worksets = null;
                    List<WorksetPreview> filteredWorksets = new List<WorksetPreview>();
                    ModelPath mPath = null;

                    if (doc.IsWorkshared) // If is actually workshared, Get model worksets and get non-hidden ones where there are elements
                    {
                        var filter = new WorksetKindFilter(WorksetKind.UserWorkset);
                        var worksetIterator = new FilteredWorksetCollector(doc).WherePasses(filter).GetWorksetIterator();

                        // Create ElementWorksetFilters for non-hidden worksets
                        var worksetFilters = new List<ElementFilter>();
                        // Each user workset goes into two lists: as an ElementWorksetFilter for
                        // the combined query, and as a candidate that is filtered further below.
                        while (worksetIterator.MoveNext())
                        {
                            var workset = worksetIterator.Current;
                            worksetFilters.Add(new ElementWorksetFilter(workset.Id));
                            filteredWorksets.Add(workset);
                        }

                        // Combine the filters with LogicalOrFilter
                        var orFilter = new LogicalOrFilter(worksetFilters);

                        // The workset list is then cut down to those whose Id matches the
                        // WorksetId of at least one non-type element. For example, of worksets {A,
                        // B, C} with elements only on A and C, the list keeps {A, C}.
                        var elements = new FilteredElementCollector(doc).WhereElementIsNotElementType().WherePasses(orFilter);
                        filteredWorksets = filteredWorksets.Where(x => elements.Any(el => el.WorksetId == x.Id)).Select(w => w).ToList();
                    }

                    try // Try to get ScopeBox options and run the solving code in place
                    {
                        // Check whether any of the selected elements are in a ScopeBox
                        List<ScopeBoxOpt> sbOpts = OptionTools.GetScopeBoxOptions(doc, SelElems, null, null);

                        // Check whether there are other ScopeBoxes in the model that are not selected
                        List<ScopeBoxOpt> allSbOpts = OptionTools.GetScopeBoxOptions(doc);
                        // Leftovers are the model's scope boxes whose Id is not among those found
                        // for the selection. For example, all {A, B, C} with selected {B} gives
                        // {A, C}. Except removes entries taken from allSbOpts itself, so it works
                        // on those same instances.
                        List<ScopeBoxOpt> ScopeBoxesLeftovers = allSbOpts.Except(allSbOpts.Where(sbo => sbOpts.Any(sbo2 => sbo2.ScopeBox.Id == sbo.ScopeBox.Id))).ToList();

                        // Put in dictionaries of params and elements to ignore
                        GetScopeBoxes(doc, null, sbOpts, allSbOpts, ScopeBoxesLeftovers, trnName, _ViewPlans, ref msg);

                        // Order ScopeBox options from smallest to biggest
                        List<ScopeBoxOpt> SbOptsSolInPlace = sbOpts.OrderBy(sbo => sbo.Area).ToList();

                        if (SbOptsSolInPlace.Any()) // Has to have ScopeBoxes to Solve In Place
                        {
                            List<Group> commonGroups = new List<Group>();
                            List<Group> partialGroups = new List<Group>();
                            List<Element> modelLines = new List<Element>();
                            List<List<ElementId>> ieList = new List<List<ElementId>>();
                            List<XYZ> groupscenters = new List<XYZ>();
                            List<XYZ> modelpositions = new List<XYZ>();
                            IList<Entity> entities = null;
                            // Schema that SaveGroups receives together with the groups to store.
                            SchemaDto schema = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();

                            FilteredElementCollector fec = new FilteredElementCollector(doc);
                            XYZ selectedPos = new XYZ(0, 0, 0);
                            fec.OfCategory(BuiltInCategory.OST_ProjectInformation);
                            // The first Project Information element, or null if there is none, is
                            // what SaveGroups receives as ProjectBasePointId.
                            Element ProjectBasePointId = fec.ElementAtOrDefault(0);

                            // Runs before any new groups are created, inside the same open
                            // subtransaction.
                            SolveInPlaceService.RecoverFromStaleSolveState(doc);

                            // Group SB geometry into special groups (each belongs of a column
                            // and positioned at the selected elements position or at the
                            // bounding box centroid)
                            using (var tr_CreateSwath = new SubTransaction(doc))
                            {
                                // The nested subtransaction is committed before copying, so the
                                // groups it made exist when CopyGroups reads them.
                                tr_CreateSwath.Start();
                                SolveInPlaceService.CreateGroupedGeometry(doc, SbOptsSolInPlace, null, commonGroups, partialGroups,
                                    ieList, groupscenters, modelpositions, _3D, trnName, _ViewPlans, ref msg, filteredWorksets);
                                tr_CreateSwath.Commit();
                            }

                            // Relies on commonGroups, ieList and groupscenters that
                            // CreateGroupedGeometry has just filled, so it must run after that
                            // call.
                            List<Group> partialSavedGroups = CopyGroups(doc, commonGroups, ieList, groupscenters);

                            // entities is still null at this point; it is passed through
                            // unchanged.
                            SaveGroups(doc, commonGroups, partialGroups, partialSavedGroups, schema, entities, ProjectBasePointId);

                            // These static flags are what the rest of the add-in reads to know
                            // that a partial scope box preview is active.
                            GarbeRenAvailable.IsSIP = true;
                            GarbeRenAvailable.IsSIPMode = "Scope Box Partial Preview";
                        }
                        else
                        {
                            GarbeRenAvailable.IsSIP = false;
                            // Reached when no scope box option came back for the selection. The
                            // document is still committed below, with IsSIP set to false.
                            msg = "The selected scope boxes are not suitable for solving in place partial. Please select different scope boxes.";
                            System.Windows.MessageBox.Show(msg, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                            Logger.LogWarning("No suitable scope boxes were found to solve in place partial");
                        }
                    }
                    catch (Exception ex)
                    {
                        GarbeRenAvailable.IsSIP = false;
                        // A caught failure clears IsSIP, shows the error dialog and is logged, and
                        // the transactions below still commit.
                        Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("solving in place partial");
                        Logger.LogError(nameof(SolveInPlacePartial),ex);
                    }
                    st.Commit();
                }
                tr.Commit();
            }
            // Hidden on every path, after both transactions have committed.
            optBar = new ShowSolveInPlacePartialBarCommand();
            optBar.HideOptBar();
        }

        /// <summary>
        /// Ensures copied/duplicated elements reference the correct group type so stale earlier SIP groups don't persist.
        /// </summary>
        private static void NormalizePastedGroupTypes(Document doc, ICollection<ElementId> newIds)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(NormalizePastedGroupTypes)}");
            PreviewService previewService = new PreviewService();
            // Ids that do not resolve to a Group are dropped, so a paste without groups returns
            // straight away.
            List<Group> pastedGroups = newIds.Select(id => doc.GetElement(id) as Group)
                                            .Where(g => g != null)
                                            .ToList();
            if (pastedGroups.Count == 0) return;
            List<GroupType> availableTypes = new FilteredElementCollector(doc).OfClass(typeof(GroupType)).Cast<GroupType>().ToList();

            // First pass: rebind any pasted group whose base type name differs from its current type name
            foreach (Group g in pastedGroups)
            {
                GroupType existingType = g.GroupType;
                string existingName = existingType.Name;
                // A type counts as base when stripping its name with BaseTypeNameStrict leaves the
                // name unchanged.
                string baseName = previewService.BaseTypeNameStrict(existingName);
                if (baseName == existingName)
                    continue; // already base
               // Looks up the first type in the document whose stripped name equals the pasted
               // group's stripped name.
               GroupType baseType = availableTypes.FirstOrDefault(t => previewService.BaseTypeNameStrict(t.Name) == baseName);
                if (baseType == null)
                    continue; // no base group type available to rebind
                // A failed type change is swallowed, and that group keeps its current type.
                try { ElementId _ = g.ChangeTypeId(baseType.Id); } catch { }
            }
            // Second pass: remove now-unused versioned (non-base) group types
            List<GroupType> currentTypes = new FilteredElementCollector(doc).OfClass(typeof(GroupType)).Cast<GroupType>().ToList();
            foreach (GroupType t in currentTypes)
            {
                if (previewService.BaseTypeNameStrict(t.Name) == t.Name)
                    continue; // is base
                // Every group in the document is scanned for each non-base type, not only the
                // pasted groups.
                bool stillUsed = new FilteredElementCollector(doc).OfClass(typeof(Group)).Cast<Group>().Any(g => g.GroupType.Id == t.Id);
                if (!stillUsed)
                {
                    // A failed delete is logged as a warning and the loop moves on to the next
                    // type.
                    try { doc.Delete(t.Id); } catch (Exception ex) { Logger.LogWarning(ex); }
                }
            }
        }
    }
}
