using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Mechanical;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit.Helpers
{
    /// <summary>
    /// Collects elements by scope box extents; nested boxes are found by XY containment only.
    /// </summary>
    public sealed class ScopeBoxElementCollector
    {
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

        /// <summary>
        /// Returns true if innerRect is fully contained inside outerRect
        /// (no touching edges allowed).
        /// </summary>
        public static bool IsStrictlyInsideXY(BoundingRectangleXY innerRect, BoundingRectangleXY outerRect)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(IsStrictlyInsideXY)}");

            // Strict comparisons mean a shared edge fails, e.g. inner MinX 0 against outer MinX 0
            // returns false. Z is never compared.
            return (innerRect.MinX > outerRect.MinX) &&
                   (innerRect.MinY > outerRect.MinY) &&
                   (innerRect.MaxX < outerRect.MaxX) &&
                   (innerRect.MaxY < outerRect.MaxY);
        }

        /// <summary>
        /// Convenience overload for Revit BoundingBoxXYZ (XY plan).
        /// </summary>
        public static bool IsStrictlyInsideXY(BoundingBoxXYZ inner, BoundingBoxXYZ outer)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(IsStrictlyInsideXY)}");
            Logger.LogDebug("inner As BoundingBoxXYZ, outer As BoundingBoxXYZ");

            // A missing bounding box counts as not inside.
            if (inner is null || outer is null) {
                return false;
            }

            return IsStrictlyInsideXY(new BoundingRectangleXY(inner.Min.X, inner.Min.Y, inner.Max.X, inner.Max.Y),
                                       new BoundingRectangleXY(outer.Min.X, outer.Min.Y, outer.Max.X, outer.Max.Y));
        }

        /// <summary>
        /// Gets all ScopeBox instances (native Revit API – fast!).
        /// </summary>
        public static List<Element> GetAllScopeBoxes(Document doc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(GetAllScopeBoxes)}");

            // OST_VolumeOfInterest is the scope box category; element types are excluded, so only
            // placed boxes are returned.
            return new FilteredElementCollector(doc)
                  .OfCategory(BuiltInCategory.OST_VolumeOfInterest)
                  .WhereElementIsNotElementType()
                  .ToElements()
                  .ToList();
        }

        /// <summary>
        /// From a list, returns ONLY the scope boxes that are strictly inside the given scopeBox.
        /// </summary>
        public static List<Element> GetNestedScopeBoxes(Element scopeBox, System.Collections.Generic.IEnumerable<Element> candidates)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(GetNestedScopeBoxes)}");

            List<Element> result = new List<Element>();

            if (scopeBox is null || candidates is null) {
                return result;
            }

            // Passing null gives the model bounding box, independent of any view.
            BoundingBoxXYZ scopeBoxBoundingBoxXYZ = scopeBox.get_BoundingBox(null);
            if (scopeBoxBoundingBoxXYZ is null) {
                Logger.LogWarning($"{nameof(ScopeBoxElementCollector)}.{nameof(GetNestedScopeBoxes)}: scope box Id={scopeBox.Id.Value} has no model bounding box.");
                return result;
            }

            foreach (Element candidateElement in candidates) {
                if (candidateElement is null) {
                    continue;
                }

                if (candidateElement.Id == scopeBox.Id) {
                    continue;
                } // Skip the scopeBox itself

                BoundingBoxXYZ scopeBoxWithinBoundingBoxXYZ = candidateElement.get_BoundingBox(null);
                if (scopeBoxWithinBoundingBoxXYZ is null) {
                    continue;
                }

                // Only XY extents are compared, so a box at another height still counts as nested;
                // the candidate's category is not checked.
                if (IsStrictlyInsideXY(scopeBoxWithinBoundingBoxXYZ, scopeBoxBoundingBoxXYZ)) {
                    result.Add(candidateElement);
                }
            }

            return result;
        }

        /// <summary>
        /// Returns all model element Ids whose bounding box lies entirely within the given scope box,
        /// optionally filtered to a category whitelist.
        /// </summary>
        /// <param name="doc">The document. May be null.</param>
        /// <param name="scopeBox">The scope box.</param>
        /// <param name="view">View to collect from; if null, the whole document is searched.</param>
        /// <param name="allowedCategories">If non-null, only BuiltInCategory values in this set are returned.
        ///                                 If null, no category whitelist applies (all model elements returned).</param>
        /// <returns>List of element Ids.</returns>
        public static List<ElementId> GetElementsInsideScopeBox(
            Document doc,
            Element scopeBox,
            View view = null,
            System.Collections.Generic.HashSet<BuiltInCategory> allowedCategories = null)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(GetElementsInsideScopeBox)}");

            List<ElementId> result = new List<ElementId>();

            if (doc is null || scopeBox is null) {
                return result;
            }

            // Use BoundingBoxXYZ (works for both 3D and plan views) and build an Outline.
            BoundingBoxXYZ boundingBoxXYZ = scopeBox.get_BoundingBox(view);
            // With a view supplied, the box is taken as seen in that view and may be null there,
            // which yields an empty list.
            if (boundingBoxXYZ is null) {
                Logger.LogWarning($"{nameof(ScopeBoxElementCollector)}.{nameof(GetElementsInsideScopeBox)}: scope box Id={scopeBox.Id.Value} has no bounding box in the supplied view — returning empty.");
                return result;
            }

            // Zero or negative size on any axis, Z included, gives an empty result, so a flat box
            // collects nothing.
            if (boundingBoxXYZ.Max.X <= boundingBoxXYZ.Min.X ||
                boundingBoxXYZ.Max.Y <= boundingBoxXYZ.Min.Y ||
                boundingBoxXYZ.Max.Z <= boundingBoxXYZ.Min.Z) {
                Logger.LogWarning($"{nameof(ScopeBoxElementCollector)}.{nameof(GetElementsInsideScopeBox)}: scope box Id={scopeBox.Id.Value} has degenerate extents — returning empty.");
                return result;
            }

            // The filter keeps only elements whose whole bounding box lies within the outline;
            // elements crossing the boundary are left out.
            BoundingBoxIsInsideFilter insideFilter = new BoundingBoxIsInsideFilter(new Outline(boundingBoxXYZ.Min, boundingBoxXYZ.Max));

            // With a view, only elements that the collector finds in that view are considered.
            FilteredElementCollector collector = view is null ? new FilteredElementCollector(doc) : new FilteredElementCollector(doc, view.Id);

            collector = collector
                        .WhereElementIsNotElementType()
                        .WherePasses((ElementFilter)insideFilter);

            // Post-filter: keep only model elements in an allowed category, excluding scope boxes,
            // Rooms, Spaces and Areas.
            foreach (Element elem in collector) {
                if (IsCollectableModelElement(elem, allowedCategories)) {
                    result.Add(elem.Id);
                }
            }

            return result;
        }

        private static bool IsCollectableModelElement(Element elem, System.Collections.Generic.HashSet<BuiltInCategory> allowedCategories)
        {
            // Elements without a category or in a non-model category are dropped before any other
            // test.
            if (elem.Category is null) return false;
            if (elem.Category.CategoryType != CategoryType.Model) return false;

            // Exclude non-physical categories / elements.
            if (elem.Category.Id.Value == (long)BuiltInCategory.OST_VolumeOfInterest) return false;
            if (elem is Room) return false;
            if (elem is Space) return false;
            if (elem is Autodesk.Revit.DB.Area) return false;

            // The category id value is cast to BuiltInCategory, so the whitelist can match only
            // built-in categories.
            if (allowedCategories is not null && !allowedCategories.Contains((BuiltInCategory)elem.Category.Id.Value)) {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns model element Ids inside scopeBox, excluding those that also appear inside any of
        /// the nested scope boxes (SB2, SB3, …). The list therefore reflects only area exclusively
        /// inside the outermost query-level scope box.
        /// </summary>
        public static List<ElementId> GetExclusiveElementsInsideScopeBox(
            Document doc,
            Element scopeBox,
            System.Collections.Generic.IEnumerable<Element> nestedCandidates,
            View view = null,
            System.Collections.Generic.HashSet<BuiltInCategory> allowedCategories = null)
        {
            Logger.LogDebug($"{nameof(ScopeBoxElementCollector)}.{nameof(GetExclusiveElementsInsideScopeBox)}");

            // Nothing inside the outer box means nothing to subtract, so nested boxes are not
            // looked up.
            List<ElementId> allInside = GetElementsInsideScopeBox(doc, scopeBox, view, allowedCategories);
            if (allInside.Count == 0) {
                return allInside;
            }

            List<Element> nested = GetNestedScopeBoxes(scopeBox, nestedCandidates);
            if (nested.Count == 0) {
                return allInside;
            }

            // Union of element Ids inside any nested box — used to exclude from the outer result.
            var insideAnyNested = new System.Collections.Generic.HashSet<ElementId>();
            foreach (Element sb in nested) {
                // Nested boxes use the same view and whitelist so their Ids are comparable with
                // the outer list.
                foreach (ElementId eid in GetElementsInsideScopeBox(doc, sb, view, allowedCategories)) {
                    insideAnyNested.Add(eid);
                }
            }

            // Example: the outer box holds A, B, C and a nested box holds B, giving A and C. An
            // element crossing a nested box's edge is not inside it and stays in the result.
            return allInside
                .Where(eid => !insideAnyNested.Contains(eid))
                .ToList();
        }
    }
}
