/*
 * Resolves option selections in a Revit document by deleting or moving content tied to scope
 * boxes, deleting the contents of worksets whose rules fail, and setting global parameter values.
 * For scope boxes, SolvePrimaryFalseScopeBoxOptions measures each box in the primary solve view
 * and assigns it the elements lying inside it. It then deletes, per box, the box's planes and
 * those elements. SolveFalseScopeBoxOptions and SolveTrueScopeBoxOptions read the Elems and Area
 * already set on each option. The false pass deletes planes, elements and boxes, while the true
 * pass first moves the elements of boxes with a passing condition and then deletes their planes
 * and boxes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Revit.Models;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    public static partial class SolveTools
    {
        /// <summary>
        /// Fills bb, Area and Elems on each option as a side effect and returns the same list. With
        /// no options or no primary solve view setting, it returns the list without doing anything
        /// else.
        /// </summary>
        public static object SolvePrimaryFalseScopeBoxOptions(Document doc, List<OptSel> OptSels, List<ScopeBoxOpt> ScopeBoxOpts = null)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveTools", "SolvePrimaryFalseScopeBoxOptions"));
            if (ScopeBoxOpts == null)
                ScopeBoxOpts = OptionTools.GetScopeBoxOptions(doc, null, null, OptSels, false, true);
            if (ScopeBoxOpts.Count < 1)
                return ScopeBoxOpts;

            // Bounding boxes are measured in the view stored in this project setting, so without
            // it nothing can be assigned or deleted.
            ElementId elemId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema());
            if (elemId == null)
                return ScopeBoxOpts;

            // The cast requires the setting to name a ViewPlan; any other element type throws
            // InvalidCastException here.
            ViewPlan primaryView = (ViewPlan)doc.GetElement(elemId);

            int count = 0;
            foreach (var sb in ScopeBoxOpts)
            {
                // A null box means the scope box has no extent in this view, and such options keep
                // bb null and are skipped by every later step.
                BoundingBoxXYZ bb = sb.ScopeBox.get_BoundingBox(primaryView);
                if (bb == null)
                    continue;

                // Values already present on the option are kept and only missing ones are filled.
                // For example, a box 100 by 40 in Revit internal units gets Area 4000.
                if (sb.bb == null)
                    sb.bb = bb;
                if (sb.Area == 0)
                {
                    double x = bb.Max.X - bb.Min.X, y = bb.Max.Y - bb.Min.Y;
                    sb.Area = x * y;
                }
                count++;

            }

            // Collects non-type elements in the primary view; each is tested against every
            // measured box.
            FilteredElementCollector coll = new FilteredElementCollector(doc, primaryView.Id);
            coll.WhereElementIsNotElementType();
            foreach (Element el in coll)
            {
                if (!el.IsValidObject)
                    continue;
                // Skips systems, reference and base points, the internal origin, stacked wall
                // members, category -2000500 and any element belonging to a group.
                if (el is Autodesk.Revit.DB.Mechanical.MechanicalSystem ||
                    el is Autodesk.Revit.DB.Plumbing.PipingSystem ||
                    el is Autodesk.Revit.DB.Electrical.ElectricalSystem ||
                    el is Autodesk.Revit.DB.ReferencePoint ||
                    el is Autodesk.Revit.DB.BasePoint ||
                    el is Autodesk.Revit.DB.InternalOrigin ||
                    el is Wall && (el as Wall).IsStackedWallMember ||
                    el.Category != null && el.Category.Id.Value == -2000500L ||
                    el.GroupId != ElementId.InvalidElementId)
                    continue;

                BoundingBoxXYZ bb = el.get_BoundingBox(primaryView);
                if (bb == null) continue;
                foreach (ScopeBoxOpt sb in ScopeBoxOpts)
                {
                    if (sb.bb == null) continue;
                    // Containment is strict and checks X and Y only, ignoring Z. With a box
                    // spanning X 0..100, an element spanning 10..20 is added, but one spanning
                    // 0..20 is not because Min is equal. An element inside overlapping boxes is
                    // added to each.
                    if (bb.Min.X > sb.bb.Min.X && bb.Max.X < sb.bb.Max.X && bb.Min.Y > sb.bb.Min.Y && bb.Max.Y < sb.bb.Max.Y)
                        sb.Elems.Add(el);                
                }
            }

            // The negated key sorts largest first: areas 900 and 4000 are processed as 4000, then
            // 900. Unmeasured or zero-area boxes are left out.
            List<ScopeBoxOpt> OrderedScopeBoxOpts = ScopeBoxOpts.Where(sbo => sbo.bb != null && sbo.Area > 0).OrderBy(sbo => -sbo.Area).ToList();

            foreach (ScopeBoxOpt sbo in OrderedScopeBoxOpts)
            {
                if (!sbo.ScopeBox.IsValidObject)
                    continue;
                
                foreach (Element planeEl in OptionTools.GetScopeBoxPlanes(doc, sbo.ScopeBox.Id))
                {
                    if (planeEl.IsValidObject && !planeEl.Pinned)
                        doc.Delete(planeEl.Id);
                }

                List<ElementId> delElems = new List<ElementId>();

                // Because an element can sit in several boxes, it may already be deleted by an
                // earlier box; the IsValidObject test drops it here.
                foreach (Element elm in sbo.Elems)
                {
                    // Uncategorised elements and category -2000301 are also excluded.
                    if (elm.IsValidObject && !elm.Pinned && ProjectTools.GetSuperComponent(elm) == null &&    // don't attempt to delete pinned or nested elements
                        elm.Category != null && elm.Category.Id.Value != -2000301L)
                    {
                        try
                        {
                            delElems.Add(elm.Id);
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }
                }
                if (delElems.Count > 0)
                    try
                    {
                        // Each box is deleted separately, so a failure is logged and the next box
                        // is still processed.
                        DeleteElementsSafely(doc, delElems);
                    }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
            }

            return ScopeBoxOpts;
        }

        /// <summary>
        /// Evaluates no rules; every option passed in is deleted. Ids are merged through
        /// AddUniqueElements into deletedElems, and a single DeleteElementsSafely call after the
        /// loop removes everything collected across all boxes.
        /// </summary>
        public static void SolveFalseScopeBoxOptions(Document doc, List<OptSel> OptSels, List<ScopeBoxOpt> ScopeBoxOpts = null, List<ElementId> deletedElems = null)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveTools", "SolveFalseScopeBoxOptions"));
            if (ScopeBoxOpts == null || ScopeBoxOpts.Count < 1)
                return;

            List<ScopeBoxOpt> OrderedScopeBoxOpts = ScopeBoxOpts.OrderByDescending(sbo => sbo.Area).ToList();

            foreach (ScopeBoxOpt sbo in OrderedScopeBoxOpts)
            {
                if (!sbo.ScopeBox.IsValidObject)
                    continue;

                List<ElementId> delElems = new List<ElementId>();
                delElems.AddRange(from elem in OptionTools.GetScopeBoxPlanes(doc, sbo.ScopeBox.Id) where elem.IsValidObject && !elem.Pinned select elem.Id);
                // AddRange enumerates the query here, so errors from GetSuperComponent or element
                // access are caught in this block. Some of the box's elements may then be absent
                // from the list, but its planes and the box itself are still queued.
                try
                {
                    delElems.AddRange(from elem in sbo.Elems where elem.IsValidObject && !elem.Pinned && ProjectTools.GetSuperComponent(elem) == null &&
                            elem.Category != null && elem.Category.Id.Value != (long)BuiltInCategory.OST_Cameras select elem.Id);
                }
                catch (Exception ex)
                {
                    // Besides logging, the failure is recorded as a FailureMessage naming the
                    // scope box id on the application's shared status object.
                    Logger.LogError(string.Format("{0}.{1}", "SolveTools", "SolveFalseScopeBoxOptions"), ex);
                    ExtApp.thisApp.sl.Failed = false;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(
                        ex.Message,
                        string.Format("Deletion of elements within Scope Box with Id: {0} failed. Remaining elements inside scope box may not have been deleted.", sbo.ScopeBox.Id.Value)
                    ));
                }
                // The box itself is queued for deletion unless pinned; pinned boxes and pinned
                // planes stay.
                if (!sbo.ScopeBox.Pinned)
                    delElems.Add(sbo.ScopeBox.Id);

                AddUniqueElements(ref deletedElems, delElems, doc);
            }

            DeleteElementsSafely(doc, deletedElems);
        }

        /// <summary>
        /// Only the first condition whose rule passes counts. A box with no passing condition is
        /// left completely untouched, including its planes. The move vector is xyzTo minus xyzFrom
        /// with Z dropped: from (10,5,3) to (60,5,0) gives (50,0,0). With ModelOnly set, nothing is
        /// moved, but the planes and boxes of matched boxes are still deleted. SelElemIds, when
        /// given, receives every id queued to move.
        /// </summary>
        public static void SolveTrueScopeBoxOptions(Document doc, List<OptSel> OptSels, List<ScopeBoxOpt> ScopeBoxOpts = null, List<ElementId> SelElemIds = null, bool ModelOnly = false)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveTrueScopeBoxOptions)}");

            if (ScopeBoxOpts == null || ScopeBoxOpts.Count == 0) return;

            List<ElementId> delElems = new List<ElementId>();
            // Boxes are taken smallest first. Moves are deferred until all boxes are read, so
            // elems2Move and vec form parallel lists whose entry i belongs to the same box.
            List<ScopeBoxOpt> OrderedScopeBoxOpts = ScopeBoxOpts.OrderBy(sbo => sbo.Area).ToList();
            List<List<ElementId>> elems2Move = new List<List<ElementId>>();
            List<XYZ> vec = new List<XYZ>();

            foreach (ScopeBoxOpt sbo in OrderedScopeBoxOpts)
            {
                var conditions = sbo.Conditions.Where(c => OptionRule.SolveRule(OptSels, c.Rule)).ToList();
                if (conditions.Count < 1)
                    continue;

                ScopeBoxOptCond cond = conditions[0];

                if (cond.xyzFrom != null && cond.xyzTo != null)
                {
                    var temp = new List<ElementId>();

                    if (!ModelOnly)
                    {
                        // Unlike the deletion passes, pinned elements are included here, and only
                        // cameras and uncategorised elements are left out.
                        foreach (Element e in sbo.Elems.Where(elem => elem.IsValidObject && elem.Category != null && elem.Category.Id.Value != (long)BuiltInCategory.OST_Cameras).ToList())
                        {
                            temp.Add(e.Id);
                            SelElemIds?.Add(e.Id);
                        }
                    }

                    XYZ v3 = new XYZ(cond.xyzTo.X - cond.xyzFrom.X, cond.xyzTo.Y - cond.xyzFrom.Y, 0.0);
                    // The vector is stored only together with a non-empty id list, which keeps the
                    // two lists aligned by index.
                    if (temp.Count > 0)
                    {
                        elems2Move.Add(temp);
                        vec.Add(v3);
                    }
                }
                delElems.AddRange(from elem in OptionTools.GetScopeBoxPlanes(doc, sbo.ScopeBox.Id)
                        where elem.IsValidObject && !elem.Pinned
                        select elem.Id);

                if (!sbo.ScopeBox.Pinned)
                    delElems.Add(sbo.ScopeBox.Id);
            }
            for (int i = 0; i <= elems2Move.Count - 1; i = checked(i + 1))
            {
                List<ElementId> EIDs = elems2Move[i];
                // Keeps ids that still resolve and have no super component, so only top-level
                // elements are handed to MoveElements.
                List<ElementId> EIDsChildren = EIDs.Where(eid => doc.GetElement(eid) != null && ProjectTools.GetSuperComponent(doc.GetElement(eid)) == null).ToList();
                // Ids no longer in the document are only reported; they are already excluded from
                // the move list.
                List<ElementId> unmovedEIDs = EIDs.Where(eid => doc.GetElement(eid) == null).ToList();
                if (unmovedEIDs.Count > 0)
                {
                    Logger.LogWarning(string.Format("SolveTrueScopeBoxOptions: The following ElementIds do not exist in the document and will be skipped: {0}", string.Join(",", unmovedEIDs.Select(eid => eid.ToString()))));
                }
                XYZ vector = vec[i];
                try
                {
                    // A failed move is logged and the remaining boxes are still moved.
                    ElementTransformUtils.MoveElements(doc, EIDsChildren, vector);
                }
                catch (Exception ex)
                {
                    Logger.LogError(string.Format("{0}.{1}", "SolveTools", "SolveTrueScopeBoxOptions"), ex);
                }
            }
            // Deletion runs after all moves.
            DeleteElementsSafely(doc, delElems);
        }

        /// <summary>
        /// Worksets without a rule are never touched. For each workset whose rule fails, every
        /// element in it is queued, and one call deletes the queue after all worksets are checked.
        /// </summary>
        public static void SolveWorksetOptions(Document doc, List<OptSel> OptSels)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveTools", "SolveWorksetOptions"));

            List<WorksetModel> worksets = ProjectTools.GetWorksets(doc);
            var ruledWorksets = worksets.Where(wsm => !string.IsNullOrEmpty(wsm.Rule));
            List<ElementId> delElems = new List<ElementId>();

            foreach (WorksetModel wsm in ruledWorksets)
            {
                if (!OptionRule.SolveRule(OptSels, wsm.Rule))
                {
                    // Collect all elements inside the solved out workset
                    var worksetCollector = new FilteredElementCollector(doc);
                    // The false argument means the filter is not inverted and matches elements in
                    // this workset.
                    var worksetFilter = new ElementWorksetFilter(wsm.Workset.Id, false);
                    // Gets all elements of the worksets that are to be deleted
                    var wsmElems = worksetCollector.WherePasses(worksetFilter).ToElements();
                    if (wsmElems.Count > 0)
                    {
                        foreach (Element e in wsmElems)
                        {
                            try
                            {
                                // Skips elements already queued from another workset and those the
                                // validation rejects; an exception on one element is logged
                                // without stopping the others.
                                if (IsElementDeletable(doc, delElems, e))
                                    delElems.Add(e.Id);
                            }
                            catch (Exception ex)
                            {
                                Logger.LogWarning(ex);
                            }
                        }
                    }
                }
            }
            DeleteElementsSafely(doc, delElems);
        }

        /// <summary>
        /// True only if the id still resolves, is not yet in delElems and passes
        /// DocumentValidation.CanDeleteElement. The Contains check scans the list linearly.
        /// </summary>
        public static bool IsElementDeletable(Document doc, List<ElementId> delElems, Element elem)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveTools", "IsElementDeletable"));
            return doc.GetElement(elem.Id) != null && !delElems.Contains(elem.Id) && DocumentValidation.CanDeleteElement(doc, elem.Id);
        }

        /// <summary>
        /// For each global parameter option, the first condition whose rule passes sets the value
        /// and ends that option's loop. Parameters driven by a formula are left unchanged.
        /// </summary>
        public static void SolveGlobalParameterOptions(Document doc, List<OptSel> OptSels)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveTools", "SolveGlobalParameterOptions"));
            foreach (var gpo in OptionTools.GetGlobalParameterOptions(doc))
            {
                foreach (var cond in gpo.Conditions)
                {
                    if (OptionRule.SolveRule(OptSels, cond.Rule))
                    {
                        var gp = (GlobalParameter)gpo.Elem;
                        if (gp.IsDrivenByFormula)
                            break;
                        // The current value's type chooses the conversion of the OptValue text:
                        // "12" becomes 12 on an integer parameter and 12.0 on a double. Values of
                        // any other type are not set.
                        var v = gp.GetValue();
                        try
                        {
                            if (v is StringParameterValue)
                                gp.SetValue(new StringParameterValue(cond.OptValue));
                            else if (v is IntegerParameterValue)
                                gp.SetValue(new IntegerParameterValue(Conversions.ToInteger(cond.OptValue)));
                            else if (v is DoubleParameterValue)
                                gp.SetValue(new DoubleParameterValue(Conversions.ToDouble(cond.OptValue)));
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                        // This break also runs after a failed conversion, so later conditions are
                        // not tried for this parameter.
                        break;
                    }
                }
            }
        }
    }
}
