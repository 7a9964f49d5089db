using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;


namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {
        /// <summary>
        /// Retrieves a list of scope box options from the specified Revit document and collection of scope box
        /// elements.
        /// </summary>
        /// <remarks>This method uses schema-based filtering to extract condition entities stored on each
        /// scope box. When filtering options using the optional OptSel and flag parameters, only scope boxes with
        /// conditions matching the specified criteria are included.</remarks>
        /// <param name="doc">The Revit document containing the scope box elements. Cannot be null.</param>
        /// <param name="elems">A collection of elements to be filtered, used when only a subset of scope boxes to the passed in elems is
        /// required.</param>
        /// <param name="OptSels">An optional list of OptSel objects used to filter scope box options by name and options set. If specified, only
        /// scope boxes with matching option sets are included.</param>
        /// <param name="OnlyTrue">If true, only scope boxes that satisfy at least one of the specified options are included in the result.</param>
        /// <param name="OnlyFalse">If true, only scope boxes that do not satisfy any of the specified options are included in the result.</param>
        /// <returns>A list of ScopeBoxOpt objects representing the filtered scope box options. The list may be empty if no
        /// scope boxes match the specified criteria. </returns>
        public static List<ScopeBoxOpt> GetScopeBoxOptions(Document doc, List<Element> elems, View? v = null, List<OptSel> OptSels = null, bool OnlyTrue = false, bool OnlyFalse = false)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetScopeBoxOptions)}");

            Schema schema = SchemaProvider.ScopeBoxOptionSchema();
            List<ScopeBoxOpt> ScopeBoxOpts = [];

            // With a view, only elements visible in that view are collected.
            FilteredElementCollector col = (v == null)
                ? new(doc)
                : new(doc, v.Id);

            // Only scope boxes that carry a valid entity of the option schema are kept.
            List<Element> AllScopeBoxElems = [.. col.OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                .Where(a => a.elemDao.GetEntity(schema).IsValid())
                .Select(a => a.elem)];

            foreach (Element e in AllScopeBoxElems)
            {
                // A null or empty elems list means no restriction.
                if ((elems != null) && (elems.Count >= 1))
                {
                    if (!(elems.Any(x => x.Id == e.Id))) { continue; }
                }

                // Parent status is judged against every scope box that has the option entity, not
                // only those kept by elems.
                ScopeBoxOpt ScopeBoxOpt = new()
                {
                    ScopeBox = e,
                    Conditions = [],
                    isParent = !ScopeBoxOpt.IsChildScopeBox(e, AllScopeBoxElems)
                };

                IElementDao ed = ElementDaoFactory.Create(e);

                IList<Entity> entities = [.. ed.GetEntity(schema).Get<IList<Entity>>("Conditions")];

                foreach (Entity b in entities)
                {
                    // A missing or invalid id gives a null plane. An id that points to a
                    // non-ReferencePlane element makes the cast throw.
                    ScopeBoxOptCond sboc = new(ScopeBoxOpt)
                    {
                        Rule = b.Get<string>("Rule"),
                        FromPlane1 = (ReferencePlane)doc.GetElement(b.Get<ElementId>("FromPlane1")),
                        FromPlane2 = (ReferencePlane)doc.GetElement(b.Get<ElementId>("FromPlane2")),
                        ToPlane1 = (ReferencePlane)doc.GetElement(b.Get<ElementId>("ToPlane1")),
                        ToPlane2 = (ReferencePlane)doc.GetElement(b.Get<ElementId>("ToPlane2"))
                    };

                    // Points are stored only when all four planes resolve and both intersections
                    // exist. Otherwise the condition is still added, with both Set flags left
                    // false.
                    if ((sboc.FromPlane1 != null) && (sboc.FromPlane2 != null) && (sboc.ToPlane1 != null) && (sboc.ToPlane2 != null))
                    {
                        XYZ from = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.FromPlane1), ProjectTools.GetLineFromRefPlane(sboc.FromPlane2));
                        XYZ to = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.ToPlane1), ProjectTools.GetLineFromRefPlane(sboc.ToPlane2));

                        if ((from != null) && (to != null))
                        {
                            sboc.FromPlanesSet = true;
                            sboc.ToPlanesSet = true;
                            sboc.xyzFrom = from;
                            sboc.xyzTo = to;
                        }
                    }

                    ScopeBoxOpt.Conditions.Add(sboc);
                }

                // This is evaluated lazily and re-run by each Count() below. It is only used when
                // OptSels is non-null.
                IEnumerable<ScopeBoxOptCond> _conditions = ScopeBoxOpt.Conditions.Where(cond => cond.TryGetCond(OptSels));

                // OnlyTrue wins over OnlyFalse when both are set. Without OptSels, every scope box
                // is returned.
                if (OnlyTrue && OptSels != null)
                {
                    if (_conditions.Count() > 0) { ScopeBoxOpts.Add(ScopeBoxOpt); }
                }
                else if (OnlyFalse && OptSels != null)
                {
                    if (_conditions.Count() < 1) { ScopeBoxOpts.Add(ScopeBoxOpt); }
                }
                else
                {
                    ScopeBoxOpts.Add(ScopeBoxOpt);
                }
            }

            return ScopeBoxOpts;
        }

        /// <summary>
        /// Populates the specified scope box options with their bounding box, plan area and plan views from the given Revit
        /// document.
        /// </summary>
        /// <remarks>Each scope box option receives its bounding box in the first plan view, the XY area of that
        /// bounding box and the full list of plan views. Scope boxes without a bounding box are left unchanged.</remarks>
        /// <param name="doc">The Revit document that contains the scope boxes and views to be evaluated. Cannot be null.</param>
        /// <param name="ScopeBoxOpts">The scope box options to update.</param>
        /// <param name="qViews">The plan views to assign. If null, all non-template solve views of the document are used.</param>
        public static void GetScopeBoxOptionViews(Document doc, List<ScopeBoxOpt> ScopeBoxOpts, List<ViewPlan> qViews = null)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetScopeBoxOptionViews)}");

            if (qViews == null)
            {
                FilteredElementCollector col = new FilteredElementCollector(doc).OfClass(typeof(ViewPlan));
                // Keeps non-template plan views that carry a valid solve-view entity.
                qViews = [.. col.Cast<ViewPlan>().Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                    .Select(a => new { a, entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)a.vpDao)) })
                    .Where(a => !a.a.vp.IsTemplate && a.entDao.IsValid())
                    .Select(a => new { a, viewP = (ElementDao)a.a.vpDao })
                    .Select(a => (ViewPlan)a.viewP.GetElement())];
            }

            // With no views, the options are returned untouched.
            if (qViews.Any() == false)
            {
                Logger.LogWarning("No solve views found. Skipping scope box view assignment.");
                return;
            }

            // Options are updated only after every bounding box has been read, so an exception
            // while reading leaves all options unchanged. Exceptions are logged, not rethrown.
            try
            {
                List<(ScopeBoxOpt, BoundingBoxXYZ, double, List<ViewPlan>)> Results = new();

                foreach (ScopeBoxOpt ScopeOpt in ScopeBoxOpts)
                {
                    // The box is taken in the first view only, and that one box and area serve
                    // every view.
                    BoundingBoxXYZ? bb = ScopeOpt.ScopeBox.get_BoundingBox(qViews.First());

                    // Options with no bounding box in that view get no bb, area or views.
                    if (bb != null)
                    {
                        double area = CalculateArea(bb);
                        Results.Add((ScopeOpt, bb, area, qViews));
                    }
                }

                // ConcurrentBag does not keep insertion order. Each entry updates its own option,
                // so the order has no effect.
                ConcurrentBag<(ScopeBoxOpt, BoundingBoxXYZ, double, List<ViewPlan>)> resultsBag = [];
                foreach (var r in Results)
                    resultsBag.Add(r);

                foreach (var (ScopeBoxOpt, bb, area, views) in resultsBag)
                {
                    ScopeBoxOpt.bb = bb;
                    ScopeBoxOpt.Area = area;
                    // Views is appended to, not replaced, so calling this again adds the views a
                    // second time.
                    ScopeBoxOpt.Views.AddRange(views);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError($"{nameof(OptionTools)}.{nameof(GetScopeBoxOptionViews)}", ex);
            }
        }
        
        /// <summary>
        /// Plan area of the box footprint, in Revit's internal units (square feet). For example,
        /// Min (0,0,0) and Max (10,4,3) give 10 × 4 = 40; the height of 3 has no effect.
        /// </summary>
        public static double CalculateArea(BoundingBoxXYZ bb)
        {
            // XY‑projection only
            double width = bb.Max.X - bb.Min.X;
            double depth = bb.Max.Y - bb.Min.Y;
            return width * depth;
        }

        /// <summary>
        /// Creates a new instance of the ScopeBoxOpt class based on the provided Revit document and scope box element.
        /// </summary>
        /// <param name="doc">The Revit document containing the scope box element.</param>
        /// <param name="ScopeBoxElem">The Revit element representing the scope box for which to retrieve the ScopeBoxOpt instance.</param>
        /// <returns>A ScopeBoxOpt instance representing the options of the specified scope box element, or null if the element is not valid.</returns>
        public static ScopeBoxOpt? GetScopeBoxOptionForEdit(Document doc, Element ScopeBoxElem)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetScopeBoxOptionForEdit)}");

            IElementDao eld = ElementDaoFactory.Create(ScopeBoxElem);

            // Null when the element has no option entity. The result here never sets isParent.
            if (!eld.GetEntity(SchemaProvider.ScopeBoxOptionSchema()).IsValid()) { return null; }

            ScopeBoxOpt ScopeBoxOpt = new()
            {
                ScopeBox = ScopeBoxElem,
                Conditions = [],
            };

            IList<Entity> entities = eld.GetEntity(SchemaProvider.ScopeBoxOptionSchema()).Get<IList<Entity>>("Conditions");
            foreach (Entity entity in entities)
            {
                ScopeBoxOptCond ScopeBoxOptCond = new(ScopeBoxOpt)
                {
                    Rule = entity.Get<string>("Rule"),
                    FromPlane1 = (ReferencePlane)doc.GetElement(entity.Get<ElementId>("FromPlane1")),
                    FromPlane2 = (ReferencePlane)doc.GetElement(entity.Get<ElementId>("FromPlane2")),
                    ToPlane1 = (ReferencePlane)doc.GetElement(entity.Get<ElementId>("ToPlane1")),
                    ToPlane2 = (ReferencePlane)doc.GetElement(entity.Get<ElementId>("ToPlane2"))
                };

                // Each side is resolved on its own here, unlike GetScopeBoxOptions. If a side's
                // planes have no intersection, that side's planes are cleared so it reads as
                // unset.
                if ((ScopeBoxOptCond.FromPlane1 != null) && (ScopeBoxOptCond.FromPlane2 != null))
                {
                    XYZ from = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ScopeBoxOptCond.FromPlane1), ProjectTools.GetLineFromRefPlane(ScopeBoxOptCond.FromPlane2));

                    if (from != null)
                    {
                        ScopeBoxOptCond.FromPlanesSet = true;
                        ScopeBoxOptCond.xyzFrom = from;
                    }
                    else
                    {
                        ScopeBoxOptCond.FromPlane1 = null;
                        ScopeBoxOptCond.FromPlane2 = null;
                    }
                }

                if ((ScopeBoxOptCond.ToPlane1 != null) && (ScopeBoxOptCond.ToPlane2 != null))
                {
                    XYZ to = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ScopeBoxOptCond.ToPlane1), ProjectTools.GetLineFromRefPlane(ScopeBoxOptCond.ToPlane2));
                    if (to != null)
                    {
                        ScopeBoxOptCond.ToPlanesSet = true;
                        ScopeBoxOptCond.xyzTo = to;
                    }
                    else
                    {
                        ScopeBoxOptCond.ToPlane1 = null;
                        ScopeBoxOptCond.ToPlane2 = null;
                    }
                }

                if ((ScopeBoxOptCond.xyzFrom != null) && (ScopeBoxOptCond.xyzTo != null))
                {
                    // Points that print as the same text count as coincident. The condition then
                    // carries no span: planes and points are cleared, but both Set flags stay
                    // true.
                    if (ScopeBoxOptCond.xyzFrom.ToString() == ScopeBoxOptCond.xyzTo.ToString())
                    {
                        ScopeBoxOptCond.FromPlane1 = null;
                        ScopeBoxOptCond.FromPlane2 = null;
                        ScopeBoxOptCond.ToPlane1 = null;
                        ScopeBoxOptCond.ToPlane2 = null;
                        ScopeBoxOptCond.FromPlanesSet = true;
                        ScopeBoxOptCond.ToPlanesSet = true;
                        ScopeBoxOptCond.xyzFrom = null;
                        ScopeBoxOptCond.xyzTo = null;
                    }
                }
                
                ScopeBoxOpt.Conditions.Add(ScopeBoxOptCond);
            }

            return ScopeBoxOpt;
        }
    }
}
