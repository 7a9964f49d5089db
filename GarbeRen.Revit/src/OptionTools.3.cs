/*
 * Collects and reads option data that Revit elements and scope boxes carry in extensible storage.
 * For each view plan that has a view entity and is listed by a scope box option, the first routine
 * adds to each matching option the elements whose in-view bounding box lies strictly inside that
 * option's box in plan. Object options are built by finding elements with a valid object option
 * entity and reading their Rule string. A quick check reports whether any scope box in the
 * document carries the scope box option schema.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {
        /// <summary>
        /// Mutates the Elems list of each entry in sbos in place and returns nothing; badRulesbos
        /// only decides which parent options are skipped.
        /// </summary>
        public static void GetFilteredScopeBoxOptElemsForPartial(Document doc, List<ScopeBoxOpt> sbos, List<ScopeBoxOpt> badRulesbos)
        {
            Logger.LogDebug(nameof(OptionTools) + "." + nameof(GetFilteredScopeBoxOptElemsForPartial));

            List<ScopeBoxOpt> Rulesbos = badRulesbos.OrderBy(sbo => sbo.Area).ToList();
            FilteredElementCollector col4 = new(doc);
            col4.OfClass(typeof(ViewPlan));

            List<Element> viewPlansEnum = col4.ToElements().ToList();
            // Keeps only non-template view plans whose view schema entity is valid; the element is
            // then taken back from the DAO rather than from the collector.
            var viewPlans = viewPlansEnum.Select(vp => (ViewPlan)vp)
                .Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                .Select(a => new { a, entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)a.vpDao)) })
                .Where(a => a.a.vp.IsTemplate == false && a.entDao.IsValid())
                .Select(el => new { el, viewP = el.a.vpDao.GetElement() })
                .ToList();

            foreach (Element viewPlan in viewPlans.Select(el => el.viewP))
            {
                bool noViewBox = true;

                foreach (ScopeBoxOpt sbo in sbos)
                {
                    if (sbo.Views.Where(v => v.Id.Value == viewPlan.Id.Value).ToList().Count > 0)
                    {
                        noViewBox = false;
                        break;
                    }
                }

                // Views that no option lists are skipped before the per-view collector runs, which
                // avoids scanning elements nobody will receive.
                if (noViewBox) continue;

                // This collector covers only elements visible in this view, so hidden elements are
                // never added to any option.
                FilteredElementCollector col3 = new(doc, viewPlan.Id);
                col3.WhereElementIsNotElementType();
                foreach (Element oFC in col3)
                {
                    if (oFC.IsValidObject == false) continue;

                    // Group members are also skipped, because any element with a valid GroupId is
                    // left out.
                    if (oFC is MechanicalSystem || oFC is PipingSystem || oFC is ElectricalSystem ||
                        oFC is ReferencePoint || oFC is BasePoint || oFC is InternalOrigin ||
                        (oFC is Wall && (oFC as Wall).IsStackedWallMember) ||
                        oFC.Category?.Id.Value == (long)BuiltInCategory.OST_Cameras || !oFC.GroupId.Equals(ElementId.InvalidElementId))
                        continue; // Skip BasePoint, InternalOrigin and System elements.

                    // Get the bounding box of the check element in view.
                    BoundingBoxXYZ bbCheckElem = oFC.get_BoundingBox((View)viewPlan);
                    // Make sure that the bounding box exists.
                    if (bbCheckElem == null) continue;

                    // An element can be added to several options if their boxes all contain it.
                    foreach (ScopeBoxOpt sbo in sbos)
                    {
                        if (sbo.bb == null)
                            continue;

                        // A parent option is skipped when any rule option's box contains its box,
                        // so elements go to the inner options instead.
                        if (sbo.isParent && Rulesbos.Where(r => r.bb.Contains(sbo.bb)).Count() > 0) continue;

                        if (sbo.Views.Where(v => v.Id.Value == viewPlan.Id.Value).Count() < 1)
                            continue;

                        // Only X and Y are compared, so height is ignored, and the inequalities
                        // are strict: with an option box X from 0 to 10, an element spanning X 0
                        // to 5 fails because 0 > 0 is false. The Elems check stops duplicates.
                        if (sbo.Elems.Where(e => e.Id.Value == oFC.Id.Value).Count() < 1)
                            if (bbCheckElem.Min.X > sbo.bb.Min.X &&
                            bbCheckElem.Max.X < sbo.bb.Max.X &&
                            bbCheckElem.Min.Y > sbo.bb.Min.Y &&
                            bbCheckElem.Max.Y < sbo.bb.Max.Y)
                                sbo.Elems.Add(oFC);
                    }
                }
            }
        }

        // Contains data about Object Options: Element, Actual Element Type, rule, and link (to navigate in Options Tab).
        public static List<ObjectOpt> GetObjectOptions(Document doc, List<Element> elems, View v = null)
        {
            Logger.LogDebug(nameof(OptionTools) + "." + nameof(GetObjectOptions));

            List<ObjectOpt> objOpts = new();
            FilteredElementCollector col;

            SchemaDto OptSchema = SchemaProvider.ObjectOptionSchema();

            // Without a view the whole document is searched; with one, only elements visible in
            // it.
            if (v == null) col = new(doc);
            else
            {
                col = new FilteredElementCollector(doc, v.Id);
            }

            col.WhereElementIsNotElementType();

            // Only elements holding a valid object option entity survive, so the elems argument
            // can only narrow this set, never add to it.
            List<Element> elements = col.Select(elem => new { elem, Dao = ElementDaoFactory.Create(elem) })
                .Where(a => a.Dao.GetEntity(OptSchema).IsValid())
                .Select(a => a.elem)
                .ToList();

            foreach (Element el in elements)
            {
                // A null or empty elems list means no narrowing: every option element found is
                // returned.
                if (elems != null && elems.Count >= 1)
                {
                    // For each parent select elements.
                    if (elems.Where(e => e.Id.Equals(el.Id)).ToList().Count <= 0)
                        continue;
                }

                objOpts.Add(GetObjectOption(el));
            }
            
            return objOpts;
        }
        
        /// <summary>
        /// Rule is read only when the entity is valid; otherwise the returned option has just Elem
        /// set.
        /// </summary>
        public static ObjectOpt GetObjectOption(Element elem)
        {
            Logger.LogDebug(nameof(OptionTools) + "." + nameof(GetObjectOption));

            SchemaDto OptSchema = SchemaProvider.ObjectOptionSchema();
            ObjectOpt objOpt = new()
            {
                Elem = elem // Add element.
            };
            IElementDao elDao = ElementDaoFactory.Create(elem);
            if (elDao.GetEntity(OptSchema).IsValid()) // If element is Object Option.
                objOpt.Rule = elDao.GetEntity(OptSchema).Get<string>("Rule");
            return objOpt;
        }

        public static bool ProjectHasScopeBoxOptions(Document doc)
        {
            Logger.LogDebug(nameof(OptionTools) + "." + nameof(ProjectHasScopeBoxOptions));

            // A null document is answered with false instead of building a collector on it.
            if (doc is null)
            {
                return false;
            }

            var sbo = SchemaProvider.ScopeBoxOptionSchema();
            var guid = new Guid(sbo.Guid);

            FilteredElementCollector col = new(doc);
            // Only scope boxes are searched, and the storage filter keeps those holding an entity
            // of this schema, so Any returns true as soon as one is found.
            return col
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .WherePasses(new Autodesk.Revit.DB.ExtensibleStorage.ExtensibleStorageFilter(guid))
                .Any();
        }
    }
}
