/*
 * Gathers Revit elements that carry option data in extensible storage. The scope-box pass walks
 * non-template plan views that have valid view-schema data and are listed by at least one
 * ScopeBoxOpt. For each such view it appends to each ScopeBoxOpt's Elems the elements whose plan
 * bounding box lies strictly inside that box, so it changes the passed-in objects instead of
 * returning a result. The object-option path collects elements with a valid object-option entity
 * and wraps each one in an ObjectOpt through GetObjectOption, which reads its Rule.
 * ProjectHasScopeBoxOptions only checks whether any scope box carries scope-box option data.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace GarbeRen.Revit {
    public static partial class OptionTools {
        public static void GetFilteredScopeBoxOptElemsForPartial(Document doc, List<ScopeBoxOpt> sbos, List<ScopeBoxOpt> badRulesbos) {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetFilteredScopeBoxOptElemsForPartial)}");
            // Only whether some bad-rule box contains an element is tested later, so this ordering
            // does not change which elements are assigned.
            List<ScopeBoxOpt> orderedBadRuleSbos = badRulesbos.OrderBy(sbo => sbo.Area).ToList();
            List<Element> viewPlansDirty = new FilteredElementCollector(doc).OfClass(typeof(ViewPlan)).ToElements().ToList();
            IEnumerable<ViewPlan> viewPlans = viewPlansDirty.Select(vp => (ViewPlan)vp);
            // Keeps plan views that are not templates and whose view-schema entity is valid, then
            // takes the element back from its dao.
            List<Element> viewPlansFinal = viewPlans
                .Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                .Select(a => new { 
                    a,
                    entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)a.vpDao))}
                )
                .Where(a => !a.a.vp.IsTemplate && a.entDao.IsValid())
                .Select(a => new {
                    a,
                    viewP = (ElementDao)a.a.vpDao
                    })
                .Select(a => a.viewP.GetElement())
                .ToList();
            foreach (ViewPlan viewPlan in viewPlansFinal) {
                bool isValidScopeBox = true;
                List<Element> elems = new();
                List<ScopeBoxOpt> validScopeBoxOptions = new();
                // Despite its name, the flag stays true only when no ScopeBoxOpt lists this view,
                // and such views are skipped.
                foreach (ScopeBoxOpt sbo in sbos) {
                    if (sbo.Views.Where(v => v.Id.Equals(viewPlan.Id)).ToList().Count > 0) {
                        isValidScopeBox = false;
                        break;
                    }
                }
                if (isValidScopeBox) continue;

                FilteredElementCollector collector = new FilteredElementCollector(doc, viewPlan.Id);
                // Element types have no placement in the view, so only instances are tested
                // against the boxes.
                collector.WhereElementIsNotElementType();
                
                foreach (Element elem in collector) {
                    if (!elem.IsValidObject) continue;
                    //Mechanical Systems don't have any BBs apparently
                    //Electrical systems do AND they are from pretty far away
                    //Electrical Systems have been moved after being assigned Object Opts
                    if ((elem is MechanicalSystem) 
                        || (elem is PipingSystem) 
                        || (elem is ElectricalSystem) 
                        || (elem is ReferencePoint) 
                        || (elem is BasePoint)
                        || (elem is InternalOrigin)
                        || ((elem is Wall) && (elem as Wall).IsStackedWallMember) //This also doesn't have a BB for some reason
                        || (elem.Category != null && elem.Category.Id.Value == (long)BuiltInCategory.OST_Cameras)
                        || elem.GroupId != ElementId.InvalidElementId)
                        continue;

                    // The box is taken relative to this view; elements without one are never
                    // assigned.
                    BoundingBoxXYZ? elemBB = elem.get_BoundingBox(viewPlan);
                    if (elemBB != null) {
                        foreach (ScopeBoxOpt sbo in sbos) {
                            if (sbo.bb == null) continue;
                            // For a parent box, an element lying strictly inside any bad-rule box
                            // in X and Y is not assigned to that parent.
                            if (sbo.isParent) {
                                IEnumerable<ScopeBoxOpt> boIterable = orderedBadRuleSbos
                                    .Where(bo => elemBB.Min.X > bo.bb.Min.X 
                                    && elemBB.Min.Y > bo.bb.Min.Y 
                                    && elemBB.Max.X < bo.bb.Max.X 
                                    && elemBB.Max.Y < bo.bb.Max.Y);
                                if (boIterable.Count() > 0) continue;
                            }
                            // A box collects elements only from the views it lists.
                            if (sbo.Views.Where(v => v.Id.Equals(viewPlan.Id)).Count() < 1) continue;
                            // The Id check keeps an element from being added twice to the same
                            // box. Containment is strict and ignores Z: with a box spanning X 0 to
                            // 10, an element spanning X 0 to 5 fails 0 > 0 and is left out.
                            if (sbo.Elems.Where(e => e.Id.Equals(elem.Id)).Count() < 1)
                                if (elemBB.Min.X > sbo.bb.Min.X
                                    && elemBB.Max.X < sbo.bb.Max.X
                                    && elemBB.Min.Y > sbo.bb.Min.Y
                                    && elemBB.Max.Y < sbo.bb.Max.Y)
                                    sbo.Elems.Add(elem);
                        }
                    }
                }

            }
        }

        public static List<ObjectOpt> GetObjectOptions(Document doc, List<Element> elems = null, View? v = null) {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetObjectOptions)}");
            SchemaDto objectOptionSchema = SchemaProvider.ObjectOptionSchema();
            List<ObjectOpt> objOptsClean = new List<ObjectOpt>();
            FilteredElementCollector collector;
            // Without a view the whole document is searched; with one, only elements visible in
            // that view.
            if (v == null) collector = new FilteredElementCollector(doc);
            else
                collector = new FilteredElementCollector(doc, v.Id);
            collector.WhereElementIsNotElementType();
            var objects = collector
                .Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                .Where(a => a.elemDao.GetEntity(objectOptionSchema).IsValid());
            foreach (Element o in objects.Select(a => a.elem)) {
                // A null or empty elems list means no restriction; otherwise an element is kept
                // only if its Id appears in the list.
                if (elems != null && elems.Count >= 1) if (elems.Where(e => e.Id.Equals(o.Id)).ToList().Count < 1) continue;
                objOptsClean.Add(GetObjectOption(o));
            }
            return objOptsClean;
        }

        public static ObjectOpt GetObjectOption(Element elem) {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetObjectOption)}");
            SchemaDto objectOptionSchema = SchemaProvider.ObjectOptionSchema();
            ObjectOpt o = new ObjectOpt();
            o.Elem = elem;
            ElementDao elemDao = ElementDaoFactory.Create(elem);
            // Rule is set only when the entity is valid; otherwise it keeps the value ObjectOpt
            // gives it on construction.
            if (elemDao.GetEntity(objectOptionSchema).IsValid()) o.Rule = elemDao.GetEntity(objectOptionSchema).Get<string>("Rule");
            return o;
        }

        public static bool ProjectHasScopeBoxOptions(Document doc) {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(ProjectHasScopeBoxOptions)}");
            if (doc == null)
                return false;

            SchemaDto scopeBoxSchema = SchemaProvider.ScopeBoxOptionSchema();
            Guid scopeBoxGuid = new Guid(scopeBoxSchema.Guid);

            // Scope boxes are the OST_VolumeOfInterest category; the filter keeps only those
            // holding an entity of the scope-box schema.
            var collector = new FilteredElementCollector(doc)
                .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                .WherePasses(new Autodesk.Revit.DB.ExtensibleStorage.ExtensibleStorageFilter(scopeBoxGuid));

            return collector.Any();
        }
    }
}
