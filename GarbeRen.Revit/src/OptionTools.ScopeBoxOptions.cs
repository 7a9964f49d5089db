/*
 * Builds in-memory scope box options from option data stored on Revit scope boxes through
 * extensible storage. GetScopeBoxOptions collects scope boxes that carry a valid entity of the
 * scope box option schema. It turns each stored condition into a ScopeBoxOptCond with resolved
 * reference planes and intersection points, then filters options by whether any rule solves true
 * for the given selections. GetScopeBoxOptionViews then fills the bounding box, area and view list
 * on those options. GetScopeBoxOptionForEdit rebuilds one scope box's option and checks each plane
 * pair separately, clearing pairs that yield no usable point.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using Schema = GarbeRen.DataIsolation.DTOs.SchemaDto;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {
        // #scopebox #condition
        // Get scope box options related to a specific view or all views
        public static List<ScopeBoxOpt> GetScopeBoxOptions(Document doc, List<Element> elems = null, View? v = null, List<OptSel>? OptSels = null, bool OnlyTrue = false, bool OnlyFalse = false)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "OptionTools", "GetScopeBoxOptions"));
            Schema sbOptSchem = SchemaProvider.ScopeBoxOptionSchema();
            List<ScopeBoxOpt> ScopeBoxOpts = new List<ScopeBoxOpt>();
            // With a view, the collector is limited to elements visible in that view. Scope boxes
            // are kept only when their option entity is valid. This full list is reused below for
            // the parent test, so filtering by elems does not change it.
            List<Element> scopeBoxes = (v != null ? new FilteredElementCollector(doc, v.Id) : new FilteredElementCollector(doc))
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .Select(elem => new { elem, Dao = (IElementDao)ElementDaoFactory.Create(elem) })
                .Where(a => a.Dao.GetEntity(sbOptSchem).IsValid())
                .Select(a => a.elem)
                .ToList();

            foreach (Element elem in scopeBoxes)
            {
                // A null or empty elems list means no restriction; otherwise only scope boxes
                // whose Id matches one in elems are turned into options.
                if (elems == null || elems.Count < 1 || elems.Any(e => e.Id == elem.Id))
                {
                    // isParent is the negation of IsChildScopeBox, checked against every collected
                    // scope box.
                    ScopeBoxOpt opt = new ScopeBoxOpt() { ScopeBox = elem, Conditions = new ObservableCollection<ScopeBoxOptCond>(), isParent = !ScopeBoxOpt.IsChildScopeBox(elem, scopeBoxes) };
                    IElementDao Dao = ElementDaoFactory.Create(elem);

                    // Each sub-entity in the stored Conditions array becomes one condition. Plane
                    // ids are resolved with doc.GetElement, and a null result stays null through
                    // the cast.
                    foreach (Entity ent in Dao.GetEntity(sbOptSchem).Get<IList<Entity>>("Conditions"))
                    {
                        ScopeBoxOptCond sboc = new ScopeBoxOptCond(opt) { Rule = ent.Get<string>("Rule"), FromPlane1 = ((ReferencePlane)doc.GetElement(ent.Get<ElementId>("FromPlane1"))), FromPlane2 = ((ReferencePlane)doc.GetElement(ent.Get<ElementId>("FromPlane2"))), ToPlane1 = ((ReferencePlane)doc.GetElement(ent.Get<ElementId>("ToPlane1"))), ToPlane2 = ((ReferencePlane)doc.GetElement(ent.Get<ElementId>("ToPlane2"))) };

                        // Points are computed only when all four planes resolve, and both flags
                        // are set only when both intersections exist. A condition missing any
                        // plane is still added, with flags unset and no points.
                        if (sboc.FromPlane1 != null && sboc.FromPlane2 != null && sboc.ToPlane1 != null && sboc.ToPlane2 != null)
                        {
                            XYZ fromIntersect = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.FromPlane1), ProjectTools.GetLineFromRefPlane(sboc.FromPlane2));
                            XYZ toIntersect = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.ToPlane1), ProjectTools.GetLineFromRefPlane(sboc.ToPlane2));
                            if (fromIntersect != null && toIntersect != null)
                            {
                                sboc.FromPlanesSet = true;
                                sboc.ToPlanesSet = true;
                                sboc.xyzFrom = fromIntersect;
                                sboc.xyzTo = toIntersect;
                            }
                        }
                        opt.Conditions.Add(sboc);
                    }
                    // Conditions with a null Rule are skipped. The query is lazy and runs only
                    // inside the Count() of whichever branch needs it.
                    IEnumerable<ScopeBoxOptCond> scopeBoxOptCondsTrue = opt.Conditions.Where(x => x.Rule is object && GarbeRen.Common.OptionRule.SolveRule(OptSels, x.Rule));
                    // OnlyTrue wins over OnlyFalse, and both are ignored without OptSels. For
                    // example, with three conditions of which one solves true, OnlyTrue keeps the
                    // option and OnlyFalse drops it.
                    if (OnlyTrue && OptSels != null)
                    {
                        if (scopeBoxOptCondsTrue.Count() > 0) ScopeBoxOpts.Add(opt);
                    }
                    else if (OnlyFalse && OptSels != null)
                    {
                        if (scopeBoxOptCondsTrue.Count() < 1) ScopeBoxOpts.Add(opt);
                    }
                    else
                    {
                        ScopeBoxOpts.Add(opt);
                    }
                }
            }
            return ScopeBoxOpts;
        }
        // Get scope box options with associated views
        public static void GetScopeBoxOptionViews(Document doc, List<ScopeBoxOpt> ScopeBoxOpts, List<ViewPlan>? qViews = null)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "OptionTools", "GetScopeBoxOptionViews"));
            if (qViews == null)
            {
                // Without given views, this uses every non-template plan view that has a valid
                // entity of the schema chosen for that view by SolveViewSchema.
                qViews = new FilteredElementCollector(doc)
                    .OfClass(typeof(ViewPlan))
                    .Cast<ViewPlan>()
                    .Select(vp => new { vp, vpDao = (ElementDao)ElementDaoFactory.Create(vp) })
                    .Select(a => new { a.vp, a.vpDao, entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema(a.vpDao)) })
                    .Where(a => !a.vp.IsTemplate && a.entDao.IsValid())
                    .Select(a => (ViewPlan)a.vpDao.GetElement())
                    .ToList();
            }
            if (qViews.Any())
            {
                try
                {
                    // The bounding box is taken in the first view only, and every option with a
                    // box receives the same full view list. Options whose box is null in that view
                    // get no bb, Area or Views.
                    var calcResults = new List<(ScopeBoxOpt opt, BoundingBoxXYZ bb, double area, List<ViewPlan> views)>();
                    foreach (var opt in ScopeBoxOpts)
                    {
                        var bb = opt.ScopeBox.get_BoundingBox(qViews.First());
                        if (bb != null)
                        {
                            var area = CalculateArea(bb);
                            calcResults.Add((opt, bb, area, qViews));
                        }
                    }
                    // The bag's enumeration order may differ from insertion order. Each tuple
                    // carries its own option, so the assignments do not depend on that order.
                    var bag = new System.Collections.Concurrent.ConcurrentBag<(ScopeBoxOpt opt, BoundingBoxXYZ bb, double area, List<ViewPlan> views)>();

                    foreach (var result in calcResults) bag.Add(result);

                    foreach (var (opt, bb, area, views) in bag)
                    {
                        opt.bb = bb;
                        opt.Area = area;
                        // AddRange appends, so calling this twice for the same options adds the
                        // views twice. opt.Views must already exist.
                        opt.Views.AddRange(views);
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions are logged and swallowed. A failure in the first loop leaves all
                    // options untouched, while a failure during assignment leaves earlier options
                    // updated.
                    Logger.LogError(string.Format("{0}.{1}", "OptionTools", "GetScopeBoxOptionViews"), ex);
                }
            }
            else { Logger.LogWarning("No solve views found. Skipping scope box view assignment."); }
        }
        // Calculate area of bounding box
        public static double CalculateArea(BoundingBoxXYZ bb)
        {
            // Only the X and Y extents are used, and Z is ignored. For example, Min (0,0) and Max
            // (10,4) give 40 square internal length units.
            double width = bb.Max.X - bb.Min.X;
            double height = bb.Max.Y - bb.Min.Y;
            return width * height;
        }
        // Get scope box option for editing with detailed conditions
        public static ScopeBoxOpt? GetScopeBoxOptionForEdit(Document doc, Element ScopeBoxElem)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "OptionTools", "GetScopeBoxOptionForEdit"));
            IElementDao Dao = ElementDaoFactory.Create(ScopeBoxElem);
            // Returns null when the element has no valid option entity. isParent and Views are not
            // filled on this path.
            if (Dao.GetEntity(SchemaProvider.ScopeBoxOptionSchema()).IsValid())
            {
                ScopeBoxOpt opt = new ScopeBoxOpt()
                {
                    ScopeBox = ScopeBoxElem,
                    Conditions = new ObservableCollection<ScopeBoxOptCond>()
                };
                foreach (Entity ent in Dao.GetEntity(SchemaProvider.ScopeBoxOptionSchema()).Get<IList<Entity>>("Conditions"))
                {
                    ScopeBoxOptCond sboc = new ScopeBoxOptCond(opt)
                    {
                        Rule = ent.Get<string>("Rule"),
                        FromPlane1 = (ReferencePlane)doc.GetElement(ent.Get<ElementId>("FromPlane1")),
                        FromPlane2 = (ReferencePlane)doc.GetElement(ent.Get<ElementId>("FromPlane2")),
                        ToPlane1 = (ReferencePlane)doc.GetElement(ent.Get<ElementId>("ToPlane1")),
                        ToPlane2 = (ReferencePlane)doc.GetElement(ent.Get<ElementId>("ToPlane2"))
                    };

                    // Unlike GetScopeBoxOptions, each pair is handled on its own. A pair whose
                    // lines give no intersection has both planes cleared, so it reads as unset.
                    if (sboc.FromPlane1 != null && sboc.FromPlane2 != null)
                    {
                        XYZ fromIntersect = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.FromPlane1), ProjectTools.GetLineFromRefPlane(sboc.FromPlane2));
                        if (fromIntersect != null)
                        {
                            sboc.FromPlanesSet = true;
                            sboc.xyzFrom = fromIntersect;
                        }
                        else
                        {
                            sboc.FromPlane1 = null;
                            sboc.FromPlane2 = null;
                        }
                    }

                    // Same handling for the To pair, independent of whether the From pair
                    // succeeded.
                    if (sboc.ToPlane1 != null && sboc.ToPlane2 != null)
                    {
                        XYZ toIntersect = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.ToPlane1), ProjectTools.GetLineFromRefPlane(sboc.ToPlane2));
                        if (toIntersect != null)
                        {
                            sboc.ToPlanesSet = true;
                            sboc.xyzTo = toIntersect;
                        }
                        else
                        {
                            sboc.ToPlane1 = null;
                            sboc.ToPlane2 = null;
                        }
                    }

                    // Points are compared by their string form, so equality holds within the
                    // rounding of XYZ.ToString. Equal points clear all planes and points but leave
                    // both Set flags true.
                    if (sboc.xyzFrom != null && sboc.xyzTo != null && sboc.xyzFrom.ToString() == sboc.xyzTo.ToString())
                    {
                        sboc.FromPlane1 = null;
                        sboc.FromPlane2 = null;
                        sboc.ToPlane1 = null;
                        sboc.ToPlane2 = null;
                        sboc.FromPlanesSet = true;
                        sboc.ToPlanesSet = true;
                        sboc.xyzFrom = null;
                        sboc.xyzTo = null;
                    }
                    // Every stored condition is added, including ones whose planes were cleared
                    // above.
                    opt.Conditions.Add(sboc);
                }
                return opt;
            }
            else { return null; }
        }
    }
}
