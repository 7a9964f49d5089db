using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Mechanical;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Helpers
{
    /// <summary>
    /// Static-only helper; all members are called on the type.
    /// </summary>
    [StandardModule]
    public sealed class ScopeBoxElementCollector
    {
        /// <summary>
        /// Plan-XY strict containment: <paramref name="innerRect"/> is entirely inside
        /// <paramref name="outerRect"/> (all four edges strictly greater / less).
        /// Z is ignored.
        /// </summary>
        public static bool IsStrictlyInsideXY(ScopeBoxElementCollector.BoundingRectangleXY innerRect, ScopeBoxElementCollector.BoundingRectangleXY outerRect)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(IsStrictlyInsideXY)}");


            // Strict comparisons: a box that shares any edge with the outer box is not inside.
            // Example: inner MinX 0 against outer MinX 0 returns false.
            return innerRect.MinX > outerRect.MinX && innerRect.MinY > outerRect.MinY && innerRect.MaxX < outerRect.MaxX && innerRect.MaxY < outerRect.MaxY;
        }

        /// <summary>
        /// Convenience overload against two plan bounding boxes.
        /// </summary>
        public static bool IsStrictlyInsideXY(BoundingBoxXYZ inner, BoundingBoxXYZ outer)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(IsStrictlyInsideXY)}");

            Logger.LogDebug("inner As BoundingBoxXYZ, outer As BoundingBoxXYZ");

            // A missing bounding box is never inside anything.
            if (inner is null || outer is null)
                return false;

            return IsStrictlyInsideXY(new ScopeBoxElementCollector.BoundingRectangleXY(inner.Min.X, inner.Min.Y, inner.Max.X, inner.Max.Y), new ScopeBoxElementCollector.BoundingRectangleXY(outer.Min.X, outer.Min.Y, outer.Max.X, outer.Max.Y));
        }

        /// <summary>
        /// Returns every element instance whose category is the scope box category
        /// (raw category value -2006000).
        /// </summary>
        public static List<Element> GetAllScopeBoxes(Document doc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(GetAllScopeBoxes)}");


            // Element types are excluded so only placed scope box instances are returned.
            return new FilteredElementCollector(doc).OfCategory((BuiltInCategory)(-2006000L)).WhereElementIsNotElementType().ToElements().ToList();
        }

        /// <summary>
        /// For each candidate ScopeBox: keep it when its bounding box lies strictly inside
        /// <paramref name="scopeBox"/> on plan-XY. Returns the subset of <paramref name="candidates"/>
        /// that are nested children of <paramref name="scopeBox"/>. The candidate list is typically the
        /// output of <see cref="GetAllScopeBoxes"/> but any list works.
        /// </summary>
        public static List<Element> GetNestedScopeBoxes(Element scopeBox, IEnumerable<Element> candidates)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(GetNestedScopeBoxes)}");

            List<Element> result = new List<Element>();

            if (scopeBox is null || candidates is null)
                return result;

            // A null view asks for the model bounding box, so nesting is judged independently of
            // any view.
            BoundingBoxXYZ parentBox = scopeBox.get_BoundingBox((View)null);

            if (parentBox is null)
            {
                Logger.LogWarning($"{nameof(ScopeBoxElementCollector)}.{nameof(GetNestedScopeBoxes)}: scope box Id={scopeBox.Id.Value} has no model bounding box.");
                return result;
            }

            using var enumerator = candidates.GetEnumerator();

            while (enumerator.MoveNext())
            {
                Element candidate = enumerator.Current;

                if (candidate is null)
                    continue;

                // Skips the parent itself when the candidate list comes from GetAllScopeBoxes.
                if (candidate.Id == scopeBox.Id)
                    continue;

                BoundingBoxXYZ candidateBox = candidate.get_BoundingBox((View)null);

                if (candidateBox is null)
                    continue;

                // Only XY is compared, so a child at a different height still counts as nested.
                if (IsStrictlyInsideXY(candidateBox, parentBox))
                    result.Add(candidate);
            }

            return result;
        }

        /// <summary>
        /// Returns the Ids of every collectable model element whose bounding box
        /// lies inside <paramref name="scopeBox"/>.
        /// </summary>
        public static List<ElementId> GetElementsInsideScopeBox(Document doc, Element scopeBox, View view = null, HashSet<BuiltInCategory> allowedCategories = null)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(GetElementsInsideScopeBox)}");

            List<ElementId> result = new List<ElementId>();

            if (doc is null || scopeBox is null)
                return result;

            // When no view is supplied fall back to model bounds.
            BoundingBoxXYZ box = scopeBox.get_BoundingBox(view);
            if (box is null)
            {
                Logger.LogWarning($"{nameof(ScopeBoxElementCollector)}.{nameof(GetElementsInsideScopeBox)}: scope box Id={scopeBox.Id.Value} has no bounding box in the supplied view — returning empty.");
                return result;
            }

            // Degenerate boxes (any min coordinate >= its max coordinate) are rejected up front
            // so the caller sees a clean empty result.
            if (box.Max.X <= box.Min.X || (box.Max.Y <= box.Min.Y || box.Max.Z <= box.Min.Z))
            {
                Logger.LogWarning($"{nameof(ScopeBoxElementCollector)}.{nameof(GetElementsInsideScopeBox)}: scope box Id={scopeBox.Id.Value} has degenerate extents — returning empty.");
                return result;
            }
            // Filters by full 3D containment, unlike the XY-only nesting test, so elements that
            // stick out above or below the box are left out.
            BoundingBoxIsInsideFilter scopeFilter = new BoundingBoxIsInsideFilter(new Outline(box.Min, box.Max));

            // With a view, only elements in that view are considered.
            FilteredElementCollector collector = view is not null
                ? new FilteredElementCollector(doc, view.Id)
                : new FilteredElementCollector(doc);

            collector.WhereElementIsNotElementType().WherePasses(scopeFilter);

            foreach (Element eachElement in collector)
            {
                if (IsCollectableModelElement(eachElement, allowedCategories))
                    result.Add(eachElement.Id);
            }

            return result;
        }

        /// <summary>
        /// Inclusion test for the <c>BoundingBoxIsInsideFilter</c> results: an element with a
        /// model category that is not itself a scope box. <c>Room</c>, <c>Space</c>, and
        /// <c>Area</c> are excluded, and when <paramref name="allowedCategories"/> is given the
        /// element's category must be in it.
        /// </summary>
        private static bool IsCollectableModelElement(Element elem, HashSet<BuiltInCategory> allowedCategories)
        {
            if (elem.Category is null)
                return false;

            if (elem.Category.CategoryType != CategoryType.Model)
                return false;

            // Excludes scope boxes themselves, matching the category used in GetAllScopeBoxes.
            if (elem.Category.Id.Value == -2006000L)
                return false;

            // Rooms, spaces and areas are spatial elements, not modelled objects, so they are
            // never returned.
            if (elem is Room)
                return false;

            if (elem is Space)
                return false;

            if (elem is Area)
                return false;

            // The category Id is cast back to BuiltInCategory; categories that are not built in
            // simply fail the Contains check.
            if (allowedCategories is not null && !allowedCategories.Contains((BuiltInCategory)elem.Category.Id.Value))
                return false;

            return true;
        }

        /// <summary>
        /// Like <see cref="GetElementsInsideScopeBox"/>, but elements that also sit inside a
        /// nested child scope box (found among <paramref name="nestedCandidates"/> via
        /// <see cref="GetNestedScopeBoxes"/>) are omitted. If no nested candidates lie inside
        /// this parent, behaves like <see cref="GetElementsInsideScopeBox"/>.
        /// </summary>
        public static List<ElementId> GetExclusiveElementsInsideScopeBox(Document doc, Element scopeBox, IEnumerable<Element> nestedCandidates, View view = null,
                                                                         HashSet<BuiltInCategory> allowedCategories = null)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(GetExclusiveElementsInsideScopeBox)}");

            List<ElementId> parentIds = GetElementsInsideScopeBox(doc, scopeBox, view, allowedCategories);

            // Returns early to avoid scanning children when the parent holds nothing.
            if (parentIds.Count == 0)
                return parentIds;

            List<Element> children = GetNestedScopeBoxes(scopeBox, nestedCandidates);

            if (children.Count == 0)
                return parentIds;

            // Union of all children's members; an element inside any child is removed from the
            // parent result.
            HashSet<ElementId> childMembership = new HashSet<ElementId>();

            foreach (Element child in children)
            {
                // Children are collected with the same view and category filter as the parent, so
                // both sides are judged by the same rules.
                foreach (ElementId eid in GetElementsInsideScopeBox(doc, child, view, allowedCategories))
                    childMembership.Add(eid);
            }

            return parentIds.Where(eid => !childMembership.Contains(eid)).ToList();
        }

        public class BoundingRectangleXY
        {
            public double MinX { get; set; }

            public double MinY { get; set; }

            public double MaxX { get; set; }

            public double MaxY { get; set; }

            public BoundingRectangleXY(double minXCoordinate, double minYCoordinate, double maxXCoordinate, double maxYCoordinate)
            {
                MinX = minXCoordinate;
                MinY = minYCoordinate;
                MaxX = maxXCoordinate;
                MaxY = maxYCoordinate;
            }
        }
    }
}
