using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {

        /// <summary>
        /// Attempt to gather Common Room Elements (Those that should appear to be shared across most filters, but not all)
        /// and Exclusive Room elements (those that appear exclusive to a particular room)
        /// </summary>
        public static void GetFilteredScopeBoxOptElems(Document doc, List<ScopeBoxOpt> sbos, List<ScopeBoxOpt> badRulesbos)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetFilteredScopeBoxOptElems)}");
            // Order Scope boxes by area acending in this case
            // Start with the smallest areas (those are more likely to have exclusive elements inside of them)
            var sortedBads = badRulesbos.OrderBy(sbo => sbo.Area).ToList();
            // Only non-template plan views whose entity for the view schema is valid are
            // processed.
            var views = new FilteredElementCollector(doc).OfClass(typeof(ViewPlan))
                .ToElements().Select(vp => (ViewPlan)vp)
                .Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                .Select(a => new { a, entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)a.vpDao)) })
                .Where(a => !a.a.vp.IsTemplate && a.entDao.IsValid()).Select(a => new { a, viewP = (ElementDao)a.a.vpDao })
                .Select(a => a.viewP.GetElement())
                .ToList();
            foreach (View v in views)
            {
                bool canUseBad = true;
                foreach (ScopeBoxOpt sbo in sbos)
                {
                    List<View> views1 = sbo.Views;
                    if (views1.Where(vw => vw.Id == v.Id).ToList().Count > 0)
                    {
                        canUseBad = false;
                        break;
                    }
                }
                // canUseBad stays true only when no scope box lists this view, so only views that
                // belong to at least one scope box are processed.
                if (canUseBad)
                    continue;
                FilteredElementCollector col = new FilteredElementCollector(doc, v.Id);
                col.WhereElementIsNotElementType();
                foreach (Element e in col)
                {
                    // Elements returned by the collector may no longer be valid, and reading them
                    // would throw.
                    if (!e.IsValidObject)
                    {
                        continue;
                    }
                    if (e is Autodesk.Revit.DB.Mechanical.MechanicalSystem || e is Autodesk.Revit.DB.Plumbing.PipingSystem || e is Autodesk.Revit.DB.Electrical.ElectricalSystem || e is ReferencePoint || e is BasePoint || e is InternalOrigin || (e is Wall && (e as Wall).IsStackedWallMember) || (e.Category is not null && e.Category.Id.Value == -2000500) || e.GroupId != ElementId.InvalidElementId)
                    {
                        continue;
                    }
                    // Extents are taken in this view's coordinates. Elements with no extent in the
                    // view cannot be tested and are skipped.
                    var bBox = e.get_BoundingBox(v);
                    if (bBox is null)
                        continue;

                    // One element may be added to several boxes when their extents overlap,
                    // because every box is tested independently.
                    foreach (ScopeBoxOpt sbo in sbos)
                    {
                        List<Element> cElems = sbo.Elems;
                        var chkElem = cElems.Where(ce => ce.Id == e.Id).ToList();
                        if (chkElem.Count > 0)
                            continue; // Skip element already in this scope box
                        // Any box whose Id also appears in badRulesbos never receives elements.
                        // The ascending area order does not change this membership test.
                        var fChkElem = sortedBads.Where(bsb => bsb.Id == sbo.Id).ToList();
                        if (fChkElem.Count > 0)
                            continue; // Skip if this is a bad exclusive scope box
                        if (sbo.bb is null)
                            continue;
                        var sboViews = sbo.Views;
                        if (sboViews.Where(sv => sv.Id == v.Id).Count() < 1)
                            continue; // Is not a related view
                        var sboElements = sbo.Elems;
                        if (sboElements.Where(e1 => e1.Id == e.Id).Count() < 1)
                            if (bBox.Min.X > sbo.bb.Min.X && bBox.Max.X < sbo.bb.Max.X && bBox.Min.Y > sbo.bb.Min.Y && bBox.Max.Y < sbo.bb.Max.Y)
                            {
                                sbo.Elems.Add(e);
                            }
                    }
                }
            }
        }
    }
}
