/*
 * Assigns model elements in plan views to scope box options. Plan views are collected, wrapped in
 * element DAOs, and kept only if they are not templates and carry a valid entity under the solved
 * view schema. For each kept view that some option in sbos lists, the view's filtered non-type
 * elements are added to the Elems of every option whose box contains them in X and Y, so the
 * caller's option objects are changed in place.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {
        public static void GetFilteredScopeBoxOptElems(Document doc, List<ScopeBoxOpt> sbos, List<ScopeBoxOpt> badRulesbos)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetFilteredScopeBoxOptElems)}");
            // Sorted by area, but it is only used for membership tests below, so the order does
            // not change the result.
            List<ScopeBoxOpt> list = badRulesbos.OrderBy(sbo => sbo.Area).ToList();
            FilteredElementCollector filteredElementCollector = new FilteredElementCollector(doc);
            filteredElementCollector.OfClass(typeof(ViewPlan));
            IEnumerable<Element> enumerable = ((IEnumerable<Element>)filteredElementCollector.ToElements()).ToList();
            IEnumerable<ViewPlan> enumerable2 = enumerable.Select((Element vp) => (ViewPlan)vp);
            var enumerable3 = enumerable2.Select((ViewPlan vp) => new { vp, vpDao = ElementDaoFactory.Create(vp) });
            // Each view's entity is read with the schema solved from that view's own DAO; views
            // without a valid entity are dropped on the next line.
            var enumerable4 = enumerable3.Select(a => new { iwt = a, entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)a.vpDao)) });
            var enumerable5 = enumerable4.Where(a => !((View)a.iwt.vp).IsTemplate && a.entDao.IsValid());

            var all = enumerable5
                .Select(a => new { a, viewP = (ElementDao)a.iwt.vpDao })
                .Select(x => x.viewP.GetElement())
                .ToList();

            bool noViewSpecificScopeBox;

            foreach (View v in all)
            {
                // Reset for each view; a view that no option lists in Views is skipped before its
                // elements are collected.
                noViewSpecificScopeBox = true;
                foreach (ScopeBoxOpt scopeBoxOpt in sbos)
                {
                    if (scopeBoxOpt.Views.Where(view => view.Id.Value.Equals(v.Id.Value)).ToList().Count > 0)
                    {
                        noViewSpecificScopeBox = false;
                        break;
                    }
                }

                if (noViewSpecificScopeBox)
                    continue;

                // Scoped to v, so only elements visible in that view are examined.
                FilteredElementCollector e = new FilteredElementCollector(doc, v.Id);
                
                e.WhereElementIsNotElementType();
                foreach (Element ep in e)
                {
                    if (!ep.IsValidObject)
                    {
                        continue;
                    }
                    // Skips systems, reference and base points, the internal origin, stacked wall
                    // members, one category and any element inside a group.
                    if ((ep is MechanicalSystem) || (ep is PipingSystem) || (ep is ElectricalSystem) || (ep is ReferencePoint) || (ep is BasePoint) || (ep is InternalOrigin) || ((ep is Wall) && (ep as Wall).IsStackedWallMember) || (ep.Category != null && ep.Category.Id.Value == -2000500L) || ep.GroupId != ElementId.InvalidElementId)
                    {
                        continue;
                    }
                    // The box is taken as drawn in v; elements without one have no extent to test.
                    BoundingBoxXYZ boundingBoxXYZ = ep.get_BoundingBox(v);
                    if (boundingBoxXYZ is null)
                        continue;

                    // One element can be added to several options in the same view if it fits
                    // inside each of their boxes, unless a bad rule box already holds it.
                    foreach (ScopeBoxOpt sbo in sbos)
                    {
                        if (sbo.Elems.Where(elem => elem.Id.Value.Equals(ep.Id.Value)).Count() > 0)
                            continue;
                        //Skip elements already held by a bad rule box
                        if (list.Where(badrule => badrule.Elems.Where(elem => elem.Id.Value.Equals(ep.Id.Value)).Count() > 0).Count() > 0)
                            continue;
                        if (sbo.bb is null)
                            continue;
                        //Not view - specific
                        if (sbo.Views.Where(view => view.Id.Value.Equals(v.Id.Value)).Count() < 1)
                            continue;

                        // Containment is strict and planar: Z is ignored, and an element whose
                        // Min.X equals sbo.bb.Min.X, touching the edge, is not added.
                        if (sbo.Elems.Where(elem => elem.Id.Value.Equals(ep.Id.Value)).Count() < 1 && boundingBoxXYZ.Min.X > sbo.bb.Min.X && boundingBoxXYZ.Max.X < sbo.bb.Max.X && boundingBoxXYZ.Min.Y > sbo.bb.Min.Y && boundingBoxXYZ.Max.Y < sbo.bb.Max.Y)
                        {
                            sbo.Elems.Add(ep);
                        }
                    }
                }
            }
        }
    }
}
