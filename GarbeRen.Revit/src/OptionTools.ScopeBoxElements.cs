using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.Exceptions;
using GarbeRen.DataIsolation;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// This holds the Option-related methods for the Revit part of the application.
    /// </summary>
    public static partial class OptionTools
    {
        /// <summary>
        /// Returns the reference planes whose scope box parameter refers to the given Scope Box element Id.
        /// </summary>
        public static List<Element> GetScopeBoxPlanes(Document doc, ElementId ScopeBoxId)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetScopeBoxPlanes)}");

            // This filter matches reference planes whose scope box parameter (the datum one that
            // RdoScopeBoxManager.AssociatePlaneToScopeBox sets) holds ScopeBoxId. Planes with no
            // scope box hold an invalid id and never match a real scope box.
            ElementId scopeBoxParamValueProvider =
                new ElementId(BuiltInParameter.DATUM_VOLUME_OF_INTEREST);
            var filterRule = new FilterElementIdRule(new ParameterValueProvider(scopeBoxParamValueProvider),
                new FilterNumericEquals(), ScopeBoxId);
            var efilter = new ElementParameterFilter(rule: filterRule);
            var collector = new FilteredElementCollector(doc);
            var views = collector.OfCategory(BuiltInCategory.OST_CLines)
                .WherePasses(efilter)
                .ToList();

            return views;
        }
        /// <summary>
        /// Collects, for each scope box option, the elements in its plan views whose bounding boxes
        /// overlap the scope box, and records the views that hold exterior or interior Autodimension elements.
        /// </summary>
        public static void GetScopeBoxOptElems(Document doc, List<ScopeBoxOpt> sbos, List<ViewPlan> extautodimviews,
            List<ViewPlan> intautodimviews, List<ViewPlan> qViews = null)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetScopeBoxOptElems)}");

            try
            {
                // When no views are passed in, the candidates are all non-template plan views that
                // carry a valid entity of their view schema. A passed-in list is used as it
                // stands, without this filtering.
                if (qViews == null)
                {
                    var plans = new FilteredElementCollector(doc)
                        .OfClass(typeof(ViewPlan))
                        .Cast<ViewPlan>()
                        .ToList();

                    qViews = plans
                        .Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                        .Select(a => new { a.vp, a.vpDao, entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao) a.vpDao)) })
                        .Where(a => !a.vp.IsTemplate && a.entDao.IsValid())
                        .Select(a => new { a, viewP = (ElementDao) a.vpDao })
                        .Select(a => (ViewPlan) a.viewP.GetElement())
                        .ToList();
                }

                // A view can hold several scope box options, so each view id maps to a list. The
                // update step appends to the existing list, so an option that lists the same view
                // twice appears twice in that list.
                var sbo2viewsMap = new System.Collections.Concurrent.ConcurrentDictionary<ElementId, List<ScopeBoxOpt>>();

                // Map each view to the scope boxes that are *placed on* it.
                foreach (var sb in sbos)
                {
                    foreach (var view in sb.Views)
                    {
                        sbo2viewsMap.AddOrUpdate(view.Id,
                            addValueFactory: _ => new List<ScopeBoxOpt> { sb },
                            updateValueFactory: (_, list) =>
                            {
                                list.Add(sb);
                                return list;
                            });
                    }
                }

                // Collect bounding boxes for all elements.
                var allElemBounds = new System.Collections.Concurrent.ConcurrentBag<(ViewPlan plan, Element elem, BoundingBoxXYZ bounds)>();

                foreach (var plan in qViews)
                {
                    // Views that hold no scope box option are skipped. Because of this, every plan
                    // stored in allElemBounds has an entry in the map, which the indexer lookup
                    // further down relies on.
                    if (!sbo2viewsMap.ContainsKey(plan.Id))
                        continue;

                    var allElemsInView = new FilteredElementCollector(doc, plan.Id)
                        .WhereElementIsNotElementType();

                    // Autodimension annotation symbols placed in the view.
                    var annoSyms = new FilteredElementCollector(doc, plan.Id)
                        .OfCategory(BuiltInCategory.OST_GenericAnnotation)
                        .OfClass(typeof(FamilyInstance))
                        .Cast<Element>()
                        .Cast<AnnotationSymbol>();

                    // A view counts as holding exterior auto-dimensions only if an annotation's
                    // family name matches this exact string, with case and parentheses included.
                    if (annoSyms.Any(AnnoSym => ((FamilySymbol) AnnoSym.AnnotationSymbolType).Family.Name == "AutoDim(GarbeRen)"))
                        extautodimviews.Add(plan);

                    var interiorLineSchema = SchemaProvider.InteriorAutoDimLineSchema();
                    // A view counts as holding interior auto-dimensions if any line in it carries
                    // a valid entity of the interior line schema.
                    var hasInteriorLines = new FilteredElementCollector(doc, plan.Id)
                        .OfCategory(BuiltInCategory.OST_Lines)
                        .Cast<CurveElement>()
                        .Select(ceTmp => new
                        {
                            ceTmp,
                            ceDao = ElementDaoFactory.Create(ceTmp)
                        })
                        .Where(a => a.ceDao.GetEntity(interiorLineSchema).IsValid())
                        .ToList();

                    if (hasInteriorLines.Any())
                        intautodimviews.Add(plan);

                    // Get elements visible in the view that are not in groups.
                    var spatialElems = allElemsInView
                        .Where(elem => elem.IsValidObject && 
                                       elem is not MechanicalSystem &&
                                       elem is not PipingSystem &&
                                       elem is not ElectricalSystem &&
                                       elem is not ReferencePoint &&
                                       elem is not BasePoint &&
                                       elem is not InternalOrigin &&
                                       !(elem is Wall wall && wall.IsStackedWallMember) &&
                                       (elem.Category is null || elem.Category.Id.Value != (int)BuiltInCategory.OST_Cameras) &&
                                       elem.GroupId == ElementId.InvalidElementId)
                        .Select(elem => elem);

                    foreach (var elem in spatialElems)
                    {
                        // The box is taken in the plan view's context. Elements that have no
                        // extent in that view return null and are left out of the overlap test.
                        var bounds = elem.get_BoundingBox(plan);
                        if (bounds != null)
                            allElemBounds.Add((plan, elem, bounds));
                    }
                }

                var scopeToElements = new System.Collections.Concurrent.ConcurrentDictionary<ScopeBoxOpt, System.Collections.Concurrent.ConcurrentBag<Element>>();

                // Associate each element with the scope boxes on its plan whose bounds overlap it.
                foreach (var (plan, elem, bounds) in allElemBounds)
                {
                    // Boundaries that only touch count as overlap. An element can be assigned to
                    // several options on the same plan.
                    var scopesToAdd = sbo2viewsMap[plan.Id]
                        .Where(sbo => SheetAssembler.BoxesOverlapInclusive(sbo.PlanBoundingBox, bounds))
                        .Select(sbo => sbo);

                    foreach (var scopeToAdd in scopesToAdd)
                        scopeToElements.GetOrAdd(scopeToAdd, _ => new System.Collections.Concurrent.ConcurrentBag<Element>()).Add(elem);
                }

                var scopeToElementsList = scopeToElements.ToList();
                // Collected elements are appended to each option's Elems and existing entries are
                // kept. Options that matched nothing are never touched. The bag gives no ordering.
                scopeToElementsList.ForEach(kvp => kvp.Key.Elems.AddRange(kvp.Value));
            }
            catch (Exception ex)
            {
                // Any failure is logged and then swallowed. The caller gets no signal, and the
                // output lists and Elems may be left partly filled.
                Logger.LogError($"{nameof(OptionTools)}.{nameof(GetScopeBoxOptElems)}", ex);
            }
        }
    }
}
