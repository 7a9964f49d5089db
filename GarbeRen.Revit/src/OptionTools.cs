/*
 * Finds, for each scope-box option, the elements shown in its plan views whose view bounding boxes
 * overlap that option's box, and records which of those views hold auto-dimension annotations or
 * interior auto-dimension lines. GetScopeBoxPlanes is a standalone query that collects elements of
 * one category whose element-id parameter equals a given scope box id. GetScopeBoxOptElems works
 * in stages: it picks candidate views, groups options by view id, gathers each view's elements
 * with their boxes, tests them against each option, and then appends the matches to each option's
 * Elems. It fills the caller's two view lists and each option's Elems directly, and it logs and
 * swallows any exception, so those lists may be left partly filled.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit;

public static partial class OptionTools
{
    /// <summary>
    /// Builds an element-id equality rule on a built-in parameter given by its numeric id, and
    /// returns the elements of one numerically given category whose value equals ScopeBoxId.
    /// </summary>
    public static List<Element> GetScopeBoxPlanes(Document doc, ElementId ScopeBoxId)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "OptionTools", "GetScopeBoxPlanes"));
        var builtInParameter = (BuiltInParameter)(-1012201L);
        var elementId = new ElementId(builtInParameter);
        var provider = new ParameterValueProvider(elementId);
        FilterNumericRuleEvaluator evaluator = new FilterNumericEquals();
        FilterRule rule = new FilterElementIdRule(provider, evaluator, ScopeBoxId);
        var filter = new ElementParameterFilter(rule);
        var filteredElementCollector = new FilteredElementCollector(doc);
        return filteredElementCollector.OfCategory((BuiltInCategory)(-2000530L)).WherePasses(filter).ToList();
    }

    public static void GetScopeBoxOptElems(Document doc, List<ScopeBoxOpt> sbos,
        List<ViewPlan> extautodimviews, List<ViewPlan> intautodimviews, List<ViewPlan> qViews = null)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "OptionTools", "GetScopeBoxOptElems"));
        try
        {
            // With no views passed in, every plan view in the document is a candidate, but only if
            // it is not a template and has a valid entity under the view schema.
            if (qViews == null)
            {
                var source = new FilteredElementCollector(doc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>().ToList();
                // Upfront filter
                qViews = source.Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                    .Select(a => new { a, entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)a.vpDao)) })
                    .Where(a => !a.a.vp.IsTemplate && a.entDao.IsValid())
                    .Select(a => new { a, viewP = (ElementDao)a.a.vpDao })
                    .Select(a => (ViewPlan)a.viewP.GetElement()).ToList();
            }

            // Group ScopeBoxOpt objects by view
            var sbosByView = new ConcurrentDictionary<ElementId, List<ScopeBoxOpt>>();
            foreach (var sbo in sbos)
            {
                foreach (var view in sbo.Views)
                {
                    var viewId = view.Id;
                    // The first option seen for a view creates its list and later options join it;
                    // for example, A on views V1 and V2 plus B on V1 gives V1 with A and B, and V2
                    // with A only.
                    sbosByView.AddOrUpdate(viewId, new List<ScopeBoxOpt> { sbo }, (key, list) =>
                    {
                        list.Add(sbo);
                        return list;
                    });
                }
            }


            // Process elements per view
            var allElements = new ConcurrentBag<(ViewPlan View, Element Elem, BoundingBoxXYZ FilterBBox)>();
            // 1. Element Collection + Filtering
            foreach (var view in qViews)
            {
                // Only views that some option uses are scanned, so the auto-dimension view lists
                // only ever receive such views.
                if (!sbosByView.ContainsKey(view.Id)) continue;
                var collector = new FilteredElementCollector(doc, view.Id);
                collector.WhereElementIsNotElementType();

                // OfCategory and OfClass narrow this same collector, so only generic-annotation
                // family instances are checked, and the family name is matched exactly, case
                // included.
                var allAutoDims = new FilteredElementCollector(doc, view.Id);
                allAutoDims.OfCategory(BuiltInCategory.OST_GenericAnnotation);
                allAutoDims.OfClass(typeof(FamilyInstance));
                var AutodimSyms = allAutoDims.Select(AnnoSym => (AnnotationSymbol)AnnoSym).Where(AnnoSym => Operators.CompareString(((FamilySymbol)AnnoSym.AnnotationSymbolType).Family.Name, "AutoDim(GarbeRen)", false) == 0);
                if (AutodimSyms.Any()) extautodimviews.Add(view);

                var iLS = SchemaProvider.InteriorAutoDimLineSchema();
                var ceCollectorTmp = new FilteredElementCollector(doc, view.Id);
                var ceCollector = ceCollectorTmp.OfCategory(BuiltInCategory.OST_Lines).Cast<CurveElement>();

                var curveDaosTmp = ceCollector.Select(ceTmp => new { ceTmp, ceTmpDao = ElementDaoFactory.Create(ceTmp) })
                    .Where(cDaoTmp => cDaoTmp.ceTmpDao.GetEntity(iLS).IsValid());
                var curveDaos = curveDaosTmp.ToList();
                // A view counts as having interior auto-dimensions if any line element in it
                // carries a valid entity of the interior line schema.
                if (curveDaos.Any()) intautodimviews.Add(view);

                // Leaves out system elements, reference and base points, the internal origin,
                // stacked-wall members, one numerically given category and any element inside a
                // group.
                var collectedElems1 = collector.Where(elem =>
                        elem.IsValidObject
                        && !(elem is Autodesk.Revit.DB.Mechanical.MechanicalSystem)
                        && !(elem is PipingSystem)
                        && !(elem is Autodesk.Revit.DB.Electrical.ElectricalSystem)
                        && !(elem is ReferencePoint)
                        && !(elem is BasePoint)
                        && !(elem is InternalOrigin)
                        && !(elem is Wall && (Wall)elem is { IsStackedWallMember: true })
                        && (elem.Category == null || elem.Category.Id.Value != -2000500L)
                        && elem.GroupId == ElementId.InvalidElementId);

                var collectedElems2 = collectedElems1.Select(elem => elem);
                foreach (var elem in collectedElems2)
                {
                    // The box is taken as seen in this view, and elements with no box in it are
                    // skipped.
                    var bb2 = elem.get_BoundingBox(view);
                    if (bb2 == null) continue;
                    allElements.Add((view, elem, bb2));
                }
            }

            // 2. Intersection Testing
            var results = new ConcurrentDictionary<ScopeBoxOpt, ConcurrentBag<Element>>();
            // A ConcurrentBag does not keep insertion order, so the order of elements that later
            // reach Elems is not that of collection.
            foreach (var tTmp in allElements)
            {
                var (view, elem, filterBBox) = tTmp;
                // Skip irrelevant views
                if (!sbosByView.TryGetValue(view.Id, out List<ScopeBoxOpt>? viewSbos))
                    continue;
                // Get intersecting Scope Boxes for this view
                IEnumerable<ScopeBoxOpt> intersectingOpts = viewSbos
                    .Where(sbo => ElementFilterer.Intersects(sbo.GetBBBoundingBoxXYZ(view), filterBBox)).Select(sbo => sbo);

                foreach (var sbo in intersectingOpts)
                {
                    // A bag is created only for an option that gets a match, so options with no
                    // overlapping element keep their Elems unchanged.
                    results.GetOrAdd(sbo, _ => new ConcurrentBag<Element>()).Add(elem);
                }
            }

            // 3. Aggregation
            foreach (var kvp in results.ToList()) kvp.Key.Elems.AddRange(kvp.Value);
        }
        catch (Exception ex)
        {
            // The error goes to the log and the VB project error state is set and then cleared, so
            // the caller receives no exception.
            var ex2 = ex;
            ProjectData.SetProjectError(ex2);
            var ex3 = ex2;
            Logger.LogError(string.Format("{0}.{1}", "OptionTools", "GetScopeBoxOptElems"), ex3);
            ProjectData.ClearProjectError();
        }
    }
}
