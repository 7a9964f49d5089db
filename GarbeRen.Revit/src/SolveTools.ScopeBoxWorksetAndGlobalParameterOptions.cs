/*
 * Applies design-option selections to a Revit document by deleting, moving or re-valuing model
 * content. Scope-box options gather the elements that lie inside each box in a primary plan view.
 * Options that do not hold have their box planes and contained elements deleted, largest box
 * first. Options that hold move their contents by the chosen condition's vector, smallest box
 * first, and then delete the box itself. Workset options delete everything on worksets whose rule
 * fails, and global-parameter options write the value of the first matching condition.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    public sealed partial class SolveTools
    {
        /// <summary>
        /// Fills each option's bounding box, area and element list from the primary solve view,
        /// then deletes planes and contained elements for every option with a box and positive
        /// area. It returns the caller's list unfiltered and unsorted, with `bb`, `Area` and
        /// `Elems` filled in, so later solve steps can reuse it.
        /// </summary>
        public static object SolvePrimaryFalseScopeBoxOptions(Document doc, List<OptSel> OptSels, List<ScopeBoxOpt> ScopeBoxOpts = null)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolvePrimaryFalseScopeBoxOptions)}");

            if (ScopeBoxOpts == null)
                ScopeBoxOpts = OptionTools.GetScopeBoxOptions(doc, null, null, OptSels, false, true);

            // With no options there is nothing to measure or delete, so the empty list goes
            // straight back.
            if (ScopeBoxOpts.Count < 1)
            {
                return ScopeBoxOpts;
            }

            // Get the appropriate primary view for the solve
            var solveViewId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema());

            // Without a configured primary solve view, no bounding boxes can be measured, so the
            // options come back unchanged and nothing is deleted.
            if (solveViewId is null)
            {
                return ScopeBoxOpts;
            }

            // The setting must name a plan view; any other view type makes this cast throw.
            View viewPlan = (ViewPlan)doc.GetElement(solveViewId);

            // Find the scope box bounding boxes
            foreach (ScopeBoxOpt sbo in ScopeBoxOpts)
            {
                // A box with no bounding box in this view keeps a null `bb` and is later left out
                // of containment and deletion.
                BoundingBoxXYZ sbBbox = sbo.ScopeBox.get_BoundingBox(viewPlan);

                if (sbBbox is null)
                {
                    continue;
                }

                if (sbo.bb is null)
                {
                    sbo.bb = sbBbox;
                }

                // An area set earlier is kept; only a zero area is computed here, from the plan
                // extent. For example, Min (0,0) and Max (20,10) give 20 × 10 = 200.
                if (sbo.Area == 0)
                {
                    double sbWidth = sbBbox.Max.X - sbBbox.Min.X;
                    double sbLength = sbBbox.Max.Y - sbBbox.Min.Y;
                    sbo.Area = sbWidth * sbLength;
                }
            }

            // The collector is limited to the solve view, so only elements in that view can be
            // assigned to a scope box.
            var elems = new FilteredElementCollector(doc, viewPlan.Id);
            elems.WhereElementIsNotElementType();
                        
            // Find elements that are within range of the scope box
            foreach (Element elem in elems)
            {
                if (!elem.IsValidObject)
                {
                    continue;
                }

                // System elements, reference and base points, stacked-wall members and one
                // category matched by its numeric id are excluded from containment.
                if ((elem is Autodesk.Revit.DB.Mechanical.MechanicalSystem) || (elem is Autodesk.Revit.DB.Plumbing.PipingSystem) || (elem is Autodesk.Revit.DB.Electrical.ElectricalSystem))
                {
                    continue;
                }

                if ((elem is ReferencePoint) || (elem is BasePoint) || (elem is InternalOrigin))
                {
                    continue;
                }

                if ((elem is Autodesk.Revit.DB.Wall) && (elem as Autodesk.Revit.DB.Wall).IsStackedWallMember)
                {
                    continue;
                }

                if (elem.Category is object && elem.Category.Id.Value == -2000500L)
                {
                    continue;
                }

                // Group members are skipped, so grouped content is never assigned to a box.
                if (elem.GroupId != ElementId.InvalidElementId)
                {
                    continue;
                }

                BoundingBoxXYZ elemBbox = elem.get_BoundingBox(viewPlan);
                if (elemBbox is object)
                {
                    foreach (ScopeBoxOpt sbo in ScopeBoxOpts)
                    {
                        if (sbo.bb is null)
                        {
                            continue;
                        }

                        // Containment is strict and tests X and Y only, so an element touching a
                        // box edge is left out and Z is ignored. An element inside nested boxes is
                        // added to each of them.
                        if ((elemBbox.Min.X > sbo.bb.Min.X) && (elemBbox.Max.X < sbo.bb.Max.X) && (elemBbox.Min.Y > sbo.bb.Min.Y) && (elemBbox.Max.Y < sbo.bb.Max.Y))
                        {
                            sbo.Elems.Add(elem);
                        }
                    }
                }
            }

            // Negating the area sorts largest first; boxes without a bounding box or with zero
            // area are dropped from deletion.
            List<ScopeBoxOpt> scopeBoxOpts = ScopeBoxOpts.Where(sbo => sbo.bb is object && sbo.Area > 0).OrderBy(sbo => -sbo.Area).ToList();

            // For each scope box gathered
            foreach (ScopeBoxOpt scopeBoxOpt in scopeBoxOpts)
            {
                // If ScopeBox is invalid, continue
                if (!scopeBoxOpt.ScopeBox.IsValidObject)
                {
                    continue;
                }

                // Now having gathered elements, Delete the Elements in the ScopeBox, since this opt has not been met
                foreach (Element sbElem in OptionTools.GetScopeBoxPlanes(doc, scopeBoxOpt.ScopeBox.Id))
                {
                    if (!sbElem.IsValidObject)
                    {
                        continue;
                    }

                    // Pinned planes survive; unpinned ones are deleted at once, one by one, before
                    // the contained elements.
                    if (!sbElem.Pinned)
                        doc.Delete(sbElem.Id);
                }

                var elemsToDel = new List<ElementId>();

                foreach (Element elem in scopeBoxOpt.Elems)
                {                    
                    if (!elem.IsValidObject)
                    {
                        continue;
                    }

                    if (elem.Pinned)
                    {
                        continue;
                    }

                    // If elem is a subcomponent of another element, skip it; it will be deleted when the parent is deleted
                    if (ProjectTools.GetSuperComponent(elem) is object)
                    {
                        continue;
                    }

                    if (elem.Category is null)
                    {
                        continue;
                    }

                    // Elements of this category, identified by numeric id, are kept even when they
                    // sit inside the box.
                    if (elem.Category.Id.Value == -2000301L)
                    {
                        continue;
                    }

                    try
                    {
                        elemsToDel.Add(elem.Id);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }

                if (elemsToDel.Count > 0)
                {
                    try
                    {
                        // Each box's elements are deleted in one batch before the next, smaller
                        // box is handled, so later boxes meet already-removed elements and skip
                        // them by the validity check.
                        DeleteElementsSafely(doc, elemsToDel);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }

            }

            return ScopeBoxOpts;
        }

        /// <summary>
        /// Collects, for every option passed in, the unpinned box planes, the contained elements
        /// and the box itself, then deletes the accumulated list in one call. A null or empty
        /// option list does nothing.
        /// </summary>
        public static void SolveFalseScopeBoxOptions(Document doc, List<OptSel> OptSels, List<ScopeBoxOpt> ScopeBoxOpts = null, List<ElementId> deletedElems = null)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveFalseScopeBoxOptions)}");

            if (ScopeBoxOpts is null || ScopeBoxOpts.Count < 1)
                return;


            // Order scope boxes by descending size so we can solve largest first
            List<ScopeBoxOpt> soScopeBoxOpts = ScopeBoxOpts.OrderByDescending(sbo => sbo.Area).ToList();

            // For each scope box gathered
            foreach (ScopeBoxOpt scopeBoxOpt in soScopeBoxOpts)
            {
                // If ScopeBox is invalid, continue
                if (!scopeBoxOpt.ScopeBox.IsValidObject)
                {
                    continue;
                }

                // Now having gathered elements, Delete the Elements in the ScopeBox, since this opt has not been met
                var sbElemId = new List<ElementId>();

                // Only valid, unpinned planes are queued, so pinned content stays in the model.
                sbElemId.AddRange((from elem in OptionTools.GetScopeBoxPlanes(doc, scopeBoxOpt.ScopeBox.Id)
                                   where elem.IsValidObject && !elem.Pinned
                                   select elem.Id).ToList());

                try
                {
                    sbElemId.AddRange((from elem in scopeBoxOpt.Elems
                                       where elem.IsValidObject && !elem.Pinned && elem.Category is object
                                       select elem.Id).ToList());
                }
                catch (Exception ex)
                {
                    Logger.LogError((nameof(SolveTools) + "." + nameof(SolveFalseScopeBoxOptions)), ex);

                    // The failure is recorded in the session's failure messages along with the box
                    // id, and the loop goes on with the next box.
                    ExtApp.thisApp.sl.Failed = false;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(
                        ex.Message,
                        $"Deletion of elements within Scope Box with Id: {scopeBoxOpt.ScopeBox.Id.Value} failed. Remaining elements inside scope box may not have been deleted."));
                }

                if (!scopeBoxOpt.ScopeBox.Pinned)
                    sbElemId.Add(scopeBoxOpt.ScopeBox.Id);

                // `deletedElems` is passed by reference, so the helper can create or extend it;
                // the same list is then handed to the single delete call below.
                AddUniqueElements(ref deletedElems, sbElemId, doc);
            }

            DeleteElementsSafely(doc, deletedElems);
        }

        /// <summary>
        /// Moves each box's contents by its first true condition and deletes the box with its
        /// planes. Moves for all boxes run first and deletions last, so no box is removed before
        /// the elements it describes are moved.
        /// </summary>
        public static void SolveTrueScopeBoxOptions(Document doc, List<OptSel> OptSels, List<ScopeBoxOpt> ScopeBoxOpts = null, List<ElementId> SelElemIds = null, bool ModelOnly = false)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveTrueScopeBoxOptions)}");

            if (ScopeBoxOpts is null || ScopeBoxOpts.Count == 0)
                return;

            List<ElementId> elemsToDelete = new List<ElementId>();

            // Order scope boxes by ascending size so we can solve smallest first
            List<ScopeBoxOpt> soScopeBoxOpts = ScopeBoxOpts.OrderBy(sbo => sbo.Area).ToList();

            var elemsToMove = new List<List<ElementId>>();
            var vectorsToMove = new List<XYZ>();

            foreach (ScopeBoxOpt scopeBoxOpt in soScopeBoxOpts)
            {
                ObservableCollection<ScopeBoxOptCond> conditions = scopeBoxOpt.Conditions;

                // A condition counts only when it has a rule and that rule holds for the current
                // selections. A box with no such condition is left untouched, and its box is not
                // deleted.
                List<ScopeBoxOptCond> trueConditions = conditions.Where(cond => cond.Rule is object && GarbeRen.Common.OptionRule.SolveRule(OptSels, cond.Rule)).ToList();
                if (trueConditions.Count < 1)
                {
                    continue;
                }

                // Choose the first true condition in the list
                ScopeBoxOptCond chosenTrueCond = trueConditions[0];

                if (chosenTrueCond.xyzFrom is object && chosenTrueCond.xyzTo is object)
                {
                    List<ElementId> elemIds = new List<ElementId>();

                    // With `ModelOnly` set no elements are moved, but the box and its planes are
                    // still deleted below. Collected ids are also added to `SelElemIds` when the
                    // caller supplies that list.
                    if (!ModelOnly)
                    {
                        List<Element> elemGroupList = scopeBoxOpt.Elems.Where(elem => elem.IsValidObject && !elem.Pinned && elem.Category is object && elem.GroupId == ElementId.InvalidElementId && elem.Category.Id.Value != (int)BuiltInCategory.OST_VolumeOfInterest).ToList();
                        foreach (Element groupElem in elemGroupList)
                        {
                            elemIds.Add(groupElem.Id);
                            SelElemIds?.Add(groupElem.Id);
                        }
                    }

                    // Only the plan offset is used and Z is forced to 0. For example, from
                    // (10,5,3) to (30,5,0) gives (20,0,0).
                    var moveVector = new XYZ(chosenTrueCond.xyzTo.X - chosenTrueCond.xyzFrom.X, chosenTrueCond.xyzTo.Y - chosenTrueCond.xyzFrom.Y, 0);

                    // The id list and its vector are added together, so index i in `elemsToMove`
                    // always pairs with index i in `vectorsToMove`.
                    if (elemIds.Count > 0)
                    {
                        elemsToMove.Add(elemIds);
                        vectorsToMove.Add(moveVector);
                    }
                }

                List<Element> sbElemGroupList = OptionTools.GetScopeBoxPlanes(doc, scopeBoxOpt.ScopeBox.Id).Where(elem => elem.IsValidObject && !elem.Pinned).ToList();
                List<ElementId> sbElemIds = sbElemGroupList.Select(elem => elem.Id).ToList();
                elemsToDelete.AddRange(sbElemIds);

                if (!scopeBoxOpt.ScopeBox.Pinned)
                    elemsToDelete.Add(scopeBoxOpt.ScopeBox.Id);
            }

            for (int i = 0; i <= (elemsToMove.Count - 1); i++)
            {
                var currentElemsToMove = elemsToMove[i];
                // Ids whose element no longer exists are dropped and logged, so one stale id does
                // not stop the move for the rest.
                List<ElementId> validElems = currentElemsToMove.Where(elemId => doc.GetElement(elemId) != null).ToList();
                List<ElementId> invalidElems = currentElemsToMove.Where(elemId => doc.GetElement(elemId) is null).ToList();

                if (invalidElems.Count > 0)
                {
                    Logger.LogWarning($"{nameof(SolveTrueScopeBoxOptions)}: The following ElementIds do not exist in the document and will be skipped: {string.Join(",", invalidElems.Select(eid => eid.ToString()))}");
                }

                XYZ vectorToMove = vectorsToMove[i];
                try
                {
                    // A failed move is logged and the loop goes on with the remaining boxes.
                    ElementTransformUtils.MoveElements(doc, validElems, vectorToMove);
                }
                catch (Exception ex)
                {
                    Logger.LogError($"{nameof(SolveTools)}.{nameof(SolveTrueScopeBoxOptions)}", ex);
                }
            }

            DeleteElementsSafely(doc, elemsToDelete);
        }

        /// <summary>
        /// Deletes every element on a workset whose non-empty rule does not hold for the current
        /// selections. Worksets with no rule, or whose rule holds, are kept.
        /// </summary>
        public static void SolveWorksetOptions(Document doc, List<OptSel> OptSels)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveWorksetOptions)}");

            List<WorksetModel> worksets = ProjectTools.GetWorksets(doc);

            IEnumerable<WorksetModel> worksetsWithRules = worksets.Where(wsm => !string.IsNullOrEmpty(wsm.Rule));

            var delElems = new List<ElementId>();

            // For each workset with a workset rule
            foreach (WorksetModel worksetWithRule in worksetsWithRules)
            {
                if (GarbeRen.Common.OptionRule.SolveRule(OptSels, worksetWithRule.Rule))
                {
                    continue;
                }

                var collector = new FilteredElementCollector(doc);
                // The `false` argument keeps the filter uninverted, so it passes elements on this
                // workset.
                var filter = new ElementWorksetFilter(worksetWithRule.Workset.Id, false);
                IList<Element> elements = collector.WherePasses(filter).ToElements();

                if (elements.Count <= 0)
                {
                    continue;
                }

                // Elements in workset should be deleted
                foreach (Element elem in elements)
                {
                    try
                    {
                        // Checking here keeps an id from being listed twice and drops elements the
                        // document says cannot be deleted. A failing check is logged without
                        // stopping the loop.
                        if (IsElementDeletable(doc, delElems, elem)) delElems.Add(elem.Id);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }
            }

            DeleteElementsSafely(doc, delElems);
        }

        /// <summary>
        /// Returns true only when the element still resolves in the document, is not already
        /// queued, and the document validation allows deleting it. The `Contains` check scans the
        /// whole list each call.
        /// </summary>
        public static bool IsElementDeletable(Document doc, List<ElementId> delElems, Element elem)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(IsElementDeletable)}");

            return doc.GetElement(elem.Id) is object && !delElems.Contains(elem.Id) && DocumentValidation.CanDeleteElement(doc, elem.Id);
        }

        /// <summary>
        /// For each global-parameter option, the first condition whose rule holds decides the
        /// value, and later conditions are ignored.
        /// </summary>
        public static void SolveGlobalParameterOptions(Document doc, List<OptSel> OptSels)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveGlobalParameterOptions)}");

            foreach (GlobalParameterOpt gpOpt in OptionTools.GetGlobalParameterOptions(doc))
            {
                foreach (GlobalParameterOptCond gpOptCond in gpOpt.Conditions)
                {
                    if (GarbeRen.Common.OptionRule.SolveRule(OptSels, gpOptCond.Rule))
                    {
                        var gp = (GlobalParameter)gpOpt.Elem;

                        // A formula-driven parameter is left as it is, and the remaining
                        // conditions for it are not tried.
                        if (gp.IsDrivenByFormula)
                        {
                            // If a parameter is driven by formula, skip changing it
                            break;
                        }

                        // The current value's type decides how the condition's text is converted;
                        // a parameter of any other value type is left unchanged.
                        ParameterValue gpValue = gp.GetValue();

                        // Text that cannot convert to an integer or double throws, and the
                        // exception is logged rather than passed on.
                        try
                        {
                            // Apply the Global Parameter value of the matching condition
                            if (gpValue is StringParameterValue)
                                gp.SetValue(new StringParameterValue(gpOptCond.OptValue));
                            else if (gpValue is IntegerParameterValue)
                                gp.SetValue(new IntegerParameterValue(Conversions.ToInteger(gpOptCond.OptValue)));
                            else if (gpValue is DoubleParameterValue)
                                gp.SetValue(new DoubleParameterValue(Conversions.ToDouble(gpOptCond.OptValue)));
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }

                        // The loop stops after the first matching condition even when setting the
                        // value failed.
                        break;
                    }
                }
            }
        }
    }
}
