/*
 * Gathers the straight, axis-aligned basic walls in a view and wraps each one as an ExtWallSeg.
 * CollectWallSegments first builds a WallViewFilter from the view's plan cut plane and crop box.
 * It then passes each wall in the view through TryCreateWallSeg, which runs cheap type checks
 * before the geometric tests. Each part of the filter is gated by its Has flag. If a part cannot
 * be resolved, that flag stays false and its test passes every wall.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public class WallSegmentCollector
    {
        /// <summary>
        /// Walls with a location line shorter than this, in Revit internal feet, are dropped. For
        /// example, a 0.4 ft wall is skipped and a 0.5 ft wall is kept.
        /// </summary>
        private const double MinWallLengthFeet = 0.5;

        public static List<ExtWallSeg> CollectWallSegments(Document doc, View view)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(CollectWallSegments)}");

            List<ExtWallSeg> wallSegs = new List<ExtWallSeg>();

            WallViewFilter viewFilter = BuildWallViewFilter(doc, view);

            // Passing the view id limits the collector to elements visible in that view, and
            // OfClass(Wall) makes sure the cast below always yields a Wall.
            FilteredElementCollector wallCollector = new FilteredElementCollector(doc, view.Id);
            wallCollector.OfCategory(BuiltInCategory.OST_Walls);
            wallCollector.OfClass(typeof(Wall));

            foreach (Element elem in wallCollector)
            {
                Wall w = elem as Wall;

                ExtWallSeg seg = TryCreateWallSeg(w, view, viewFilter);
                if (seg != null) wallSegs.Add(seg);
            }

            return wallSegs;
        }

        private static WallViewFilter BuildWallViewFilter(Document doc, View view)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(BuildWallViewFilter)}");

            WallViewFilter f = new WallViewFilter();

            // Each resolver fills only its own fields and leaves the defaults in place on failure.
            ResolveCutPlane(doc, view, f);
            ResolveCropBox(view, f);

            return f;
        }

        private static void ResolveCutPlane(Document doc, View view, WallViewFilter f)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(ResolveCutPlane)}");

            ViewPlan planView = view as ViewPlan;
            // Only plan views with a generating level have a view range, so other views leave
            // cut-plane filtering off.
            if (planView == null || planView.GenLevel == null) return;

            try
            {
                PlanViewRange viewRange = planView.GetViewRange();
                ElementId cutPlaneLevelId = viewRange.GetLevelId(PlanViewPlane.CutPlane);
                double cutPlaneOffset = viewRange.GetOffset(PlanViewPlane.CutPlane);

                Level cutPlaneLevel = null;
                if (cutPlaneLevelId != ElementId.InvalidElementId)
                {
                    cutPlaneLevel = doc.GetElement(cutPlaneLevelId) as Level;
                }
                // Falls back to the view's own level when the range names no level or its id does
                // not resolve to a Level.
                if (cutPlaneLevel == null) cutPlaneLevel = planView.GenLevel;

                // For example, a level at 10 ft with a 4 ft offset gives a cut plane at 14 ft.
                f.CutPlaneElevation = cutPlaneLevel.Elevation + cutPlaneOffset;
                f.HasCutPlane = true;
            }
            catch (Exception)
            {
                Logger.LogWarning($"{nameof(WallSegmentCollector)}.{nameof(ResolveCutPlane)}: Failed to resolve cut plane for view {view.Id}. Cut plane filtering will be disabled.");
            }
        }

        private static void ResolveCropBox(View view, WallViewFilter f)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(ResolveCropBox)}");

            try
            {
                if (!view.CropBoxActive) return;

                BoundingBoxXYZ cropBox = view.CropBox;
                if (cropBox == null) return;

                Transform t = cropBox.Transform;
                XYZ ptMin = t.OfPoint(cropBox.Min);
                XYZ ptMax = t.OfPoint(cropBox.Max);
                // A rotated box is bounded by all four XY corners, not by two diagonal ones.
                XYZ ptMinMax = t.OfPoint(new XYZ(cropBox.Min.X, cropBox.Max.Y, cropBox.Min.Z));
                XYZ ptMaxMin = t.OfPoint(new XYZ(cropBox.Max.X, cropBox.Min.Y, cropBox.Min.Z));

                // The result is an axis-aligned XY rectangle that encloses the crop box, so for a
                // rotated crop it is larger than the crop itself.
                f.CropMinX = Math.Min(Math.Min(ptMin.X, ptMax.X), Math.Min(ptMinMax.X, ptMaxMin.X));
                f.CropMaxX = Math.Max(Math.Max(ptMin.X, ptMax.X), Math.Max(ptMinMax.X, ptMaxMin.X));
                f.CropMinY = Math.Min(Math.Min(ptMin.Y, ptMax.Y), Math.Min(ptMinMax.Y, ptMaxMin.Y));
                f.CropMaxY = Math.Max(Math.Max(ptMin.Y, ptMax.Y), Math.Max(ptMinMax.Y, ptMaxMin.Y));
                f.HasCropBox = true;
            }
            catch (Exception)
            {
                Logger.LogWarning($"{nameof(WallSegmentCollector)}.{nameof(ResolveCropBox)}: Failed to resolve crop box for view {view.Id}. Crop box filtering will be disabled.");
            }
        }

        private static ExtWallSeg TryCreateWallSeg(Wall w, View view, WallViewFilter f)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(TryCreateWallSeg)}");

            // Only WallKind.Basic passes, and basic walls that are members of a stacked wall are
            // rejected too.
            if (w.WallType.Kind != WallKind.Basic) return null;

            if (w.IsStackedWallMember) return null;

            if (!CrossesCutPlane(w, view, f)) return null;

            LocationCurve locCurve = w.Location as LocationCurve;
            // Arcs and other curves are rejected.
            if (locCurve == null || !(locCurve.Curve is Line)) return null;

            if (locCurve.Curve.Length < MinWallLengthFeet) return null;

            XYZ p1 = locCurve.Curve.GetEndPoint(0);
            XYZ p2 = locCurve.Curve.GetEndPoint(1);

            if (!WithinCropRegion(p1, p2, f)) return null;

            // Uses a 0.01 ft tolerance. Endpoints (0,0) and (10,0.005) count as horizontal, while
            // a diagonal wall fails both tests. The length check above keeps zero-length walls
            // from counting as both.
            bool isHorizontal = Math.Abs(p1.Y - p2.Y) < 0.01;
            bool isVertical = Math.Abs(p1.X - p2.X) < 0.01;
            if (!isHorizontal && !isVertical) return null;

            return new ExtWallSeg(w, p1, p2, isHorizontal, isVertical);
        }

        private static bool CrossesCutPlane(Wall w, View view, WallViewFilter f)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(CrossesCutPlane)}");

            if (!f.HasCutPlane) return true;

            BoundingBoxXYZ bbox = w.get_BoundingBox(view);
            // A wall with no bounding box in this view is kept.
            if (bbox == null) return true;

            // Keeps walls whose box reaches within 0.1 ft of the plane. With a cut at 14 ft, a
            // wall topping out at 13.85 ft is dropped and one at 13.95 ft is kept.
            if (bbox.Max.Z < f.CutPlaneElevation - 0.1) return false;
            if (bbox.Min.Z > f.CutPlaneElevation + 0.1) return false;

            return true;
        }

        private static bool WithinCropRegion(XYZ p1, XYZ p2, WallViewFilter f)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(WithinCropRegion)}");

            if (!f.HasCropBox) return true;

            double minX = Math.Min(p1.X, p2.X);
            double maxX = Math.Max(p1.X, p2.X);
            double minY = Math.Min(p1.Y, p2.Y);
            double maxY = Math.Max(p1.Y, p2.Y);

            // This is an overlap test, so a wall partly inside the crop rectangle is kept. Only a
            // wall wholly outside on X or Y is dropped.
            if (maxX < f.CropMinX || minX > f.CropMaxX) return false;
            if (maxY < f.CropMinY || minY > f.CropMaxY) return false;

            return true;
        }

        /// <summary>
        /// With its defaults, both tests are disabled and the crop bounds are unbounded.
        /// </summary>
        internal class WallViewFilter
        {
            public bool HasCutPlane;
            public double CutPlaneElevation;

            public bool HasCropBox;
            public double CropMinX;
            public double CropMaxX;
            public double CropMinY;
            public double CropMaxY;

            public WallViewFilter()
            {
                HasCutPlane = false;
                CutPlaneElevation = 0;
                HasCropBox = false;
                CropMinX = double.MinValue;
                CropMaxX = double.MaxValue;
                CropMinY = double.MinValue;
                CropMaxY = double.MaxValue;
            }
        }
    }
}
