using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Exception = System.Exception;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Collects wall segments from a Revit plan view after validating
    /// each wall against the view's cut plane, crop boundary, and
    /// structural type. Skips stacked-wall members, curtain walls,
    /// non-linear curves (arcs), sub-minimum lengths, and walls that
    /// fall entirely above or below the cut plane. When a crop box is
    /// active, walls entirely outside the crop region are also skipped.
    /// </summary>
    public class WallSegmentCollector
    {
        /// <summary>
        /// Curves shorter than this many feet are rejected, so tiny stubs never become segments.
        /// </summary>
        private const double MinWallLengthFeet = 0.5; 


        /// <summary>
        /// View filtering state captured from the host Revit plan view.
        /// </summary>
        internal class WallViewFilter
        {
            /// <summary>True when the host view is a plan view with a valid cut plane.</summary>
            public bool HasCutPlane;

            /// <summary>Cut-plane elevation in feet relative to project base point.</summary>
            public double CutPlaneElevation;

            /// <summary>True when the host view has an active crop box.</summary>
            public bool HasCropBox;

            /// <summary>Crop-box min X in project coordinates.</summary>
            public double CropMinX;

            /// <summary>Crop-box max X in project coordinates.</summary>
            public double CropMaxX;

            /// <summary>Crop-box min Y in project coordinates.</summary>
            public double CropMinY;

            /// <summary>Crop-box max Y in project coordinates.</summary>
            public double CropMaxY;

            /// <summary>Initializes crop box bounds to wide-open defaults.</summary>
            public WallViewFilter()
            {
                // With these wide-open bounds, a filter with no active crop box accepts every XY.
                // HasCropBox still gates the check.
                CropMinX = double.MinValue;
                CropMaxX = double.MaxValue;
                CropMinY = double.MinValue;
                CropMaxY = double.MaxValue;
            }
        }

        /// <summary>
        /// Collects all valid exterior wall segments from the current plan view.
        /// Validates each wall against the view's cut plane, crop
        /// boundary, and structural type before including it. Callers
        /// must ensure the view is accurately cropped around the project
        /// before relying on the results.
        /// </summary>
        /// <param name="doc">The active Revit document.</param>
        /// <param name="view">The current plan view.</param>
        /// <returns>List of validated wall segments.</returns>
        public static List<ExtWallSeg> CollectWallSegments(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.View view)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(CollectWallSegments)}");

            var wallSegments = new List<ExtWallSeg>();

            

            var filter = BuildWallViewFilter(doc, view);

            // The view-scoped collector returns only walls visible in the view. The cut-plane and
            // crop checks below narrow the set further.
            FilteredElementCollector collector = new FilteredElementCollector(doc, view.Id)
                .OfCategory(BuiltInCategory.OST_Walls)
                .OfClass(typeof(Wall)); 

            foreach (Wall myWall in collector)
            {
                var wallSeg = TryCreateWallSeg(myWall, view, filter);
                if (wallSeg != null)
                    wallSegments.Add(wallSeg);
            }

            return wallSegments;
        }

        /// <summary>
        /// Resolves cut plane and crop box elevations from the current
        /// view so individual walls can be filtered against them during
        /// extraction. Marks filtering as disabled when the view does
        /// not expose a cut plane or crop box.
        /// </summary>
        /// <param name="doc">The active Revit document.</param>
        /// <param name="view">The current plan view.</param>
        /// <returns>A resolved view filter instance.</returns>
        private static WallViewFilter BuildWallViewFilter(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.View view)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(BuildWallViewFilter)}");

            var filter = new WallViewFilter();

            ResolveCutPlane(doc, view, filter);
            ResolveCropBox(view, filter);

            return filter;
        }

        /// <summary>
        /// Resolves the active cut plane elevation from the view's
        /// ViewRange when available. Falls back to the view's generating
        /// level when the ViewRange plane has no level, and marks
        /// filtering as disabled when the ViewRange cannot be queried.
        /// </summary>
        /// <param name="doc">The active Revit document.</param>
        /// <param name="view">The current plan view.</param>
        /// <param name="filter">Output view filter being populated.</param>
        private static void ResolveCutPlane(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.View view, WallViewFilter filter)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(ResolveCutPlane)}");

            // Non-plan views and plans without a generating level leave HasCutPlane false, which
            // turns off cut-plane filtering.
            if (!(view is ViewPlan viewPlan) || viewPlan.GenLevel == null) return;

            try
            {
                PlanViewRange viewRange = viewPlan.GetViewRange();
                // The elevation is built from the cut plane's level and offset. For example,
                // a level at 10 ft with a 4 ft offset gives 14 ft.
                ElementId primaryLevelId = viewRange.GetLevelId(PlanViewPlane.CutPlane);
                double primaryOffset = viewRange.GetOffset(PlanViewPlane.CutPlane);

                Level? datumLevel = null;
                if (primaryLevelId != ElementId.InvalidElementId)
                    datumLevel = doc.GetElement(primaryLevelId) as Level;
                // Falls back to the generating level when the plane has no level or its level is
                // not a Level.
                if (datumLevel == null)
                    datumLevel = viewPlan.GenLevel;

                // Set only after both values resolve. If any query throws, HasCutPlane stays
                // false.
                filter.CutPlaneElevation = datumLevel.Elevation + primaryOffset;
                filter.HasCutPlane = true;
            }
            catch (Exception)
            {
                Logger.LogWarning($"{nameof(WallSegmentCollector)}.{nameof(ResolveCutPlane)}: Failed to resolve cut plane for view {view.Id}. Cut plane filtering will be disabled.");
            }
        }

        /// <summary>
        /// Resolves the view's crop box bounds into axis-aligned XY
        /// limits in the same project coordinate frame used by wall
        /// geometry. Marks filtering as disabled when the crop box is
        /// inactive or cannot be read.
        /// </summary>
        /// <param name="view">The current plan view.</param>
        /// <param name="filter">Output view filter being populated.</param>
        private static void ResolveCropBox(Autodesk.Revit.DB.View view, WallViewFilter filter)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(ResolveCropBox)}");

            try
            {
                if (!view.CropBoxActive) return;

                BoundingBoxXYZ box = view.CropBox;
                if (box == null) return;

                // Min and Max are in the crop box's local frame and are mapped into model
                // coordinates here. All four XY corners are mapped, because a rotated box is not
                // bounded by two diagonal corners, and Min and Max are taken per axis below.
                Transform transform = box.Transform;
                XYZ worldMin = transform.OfPoint(box.Min);
                XYZ worldMax = transform.OfPoint(box.Max);
                XYZ worldMinMax = transform.OfPoint(new XYZ(box.Min.X, box.Max.Y, box.Min.Z));
                XYZ worldMaxMin = transform.OfPoint(new XYZ(box.Max.X, box.Min.Y, box.Min.Z));
                XYZ[] corners = { worldMin, worldMax, worldMinMax, worldMaxMin };

                // Only XY is kept, so a rotated crop region is widened to its axis-aligned bounds.
                filter.CropMinX = corners.Min(p => p.X);
                filter.CropMaxX = corners.Max(p => p.X);
                filter.CropMinY = corners.Min(p => p.Y);
                filter.CropMaxY = corners.Max(p => p.Y);
                filter.HasCropBox = true;
            }
            catch (Exception)
            {
                Logger.LogWarning($"{nameof(WallSegmentCollector)}.{nameof(ResolveCropBox)}: Failed to resolve crop box for view {view.Id}. Crop box filtering will be disabled.");
            }
        }

        /// <summary>
        /// Attempts to build a wall segment after validating the wall
        /// against the supplied view filter. Returns null when the
        /// wall must be skipped (structural type, stacked member,
        /// crosses cut plane, non-linear or sub-minimum, axis-unaligned,
        /// or outside crop region).
        /// </summary>
        /// <param name="wall">The wall to evaluate.</param>
        /// <param name="view">The host view used for bounding box queries.</param>
        /// <param name="filter">Resolved view filter with cut plane and crop bounds.</param>
        /// <returns>A new <see cref="ExtWallSeg"/> or null when the wall is rejected.</returns>
        private static ExtWallSeg? TryCreateWallSeg(Wall wall, View view, WallViewFilter filter)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(TryCreateWallSeg)}");

            // Only basic walls continue. Curtain and stacked wall types are rejected first.
            if (wall.WallType.Kind != WallKind.Basic) return null;
            if (wall.IsStackedWallMember) return null;
            // The cut test runs before the geometry checks because it needs only the bounding box.
            if (!CrossesCutPlane(wall, view, filter)) return null;

            if (!(wall.Location is LocationCurve locCurve)) return null;
            // Arcs and other non-line curves are rejected, so every segment is straight.
            if (!(locCurve.Curve is Line)) return null;
            if (locCurve.Curve.Length < MinWallLengthFeet) return null;

            XYZ startPt = locCurve.Curve.GetEndPoint(0);
            XYZ endPt = locCurve.Curve.GetEndPoint(1);

            // The crop test uses the endpoints' box, so a wall that only partly overlaps the crop
            // region is kept.
            if (!WithinCropRegion(startPt, endPt, filter)) return null;

            // Walls within 0.01 ft of axis-aligned count as aligned. A segment shorter than this
            // on both axes would be both horizontal and vertical, but the minimum length rules
            // that out.
            bool isHorizontal = Math.Abs(startPt.Y - endPt.Y) < 0.01;
            bool isVertical = Math.Abs(startPt.X - endPt.X) < 0.01;
            if (!isHorizontal && !isVertical) return null;

            return new ExtWallSeg(wall, startPt, endPt, isHorizontal, isVertical);
        }

        /// <summary>
        /// Determines whether the wall's bounding box intersects the
        /// active cut plane, accounting for a small tolerance so edge
        /// touches are not silently dropped.
        /// </summary>
        /// <param name="wall">The wall to evaluate.</param>
        /// <param name="view">The host view used for bounding box queries.</param>
        /// <param name="filter">Resolved view filter with cut plane elevation.</param>
        /// <returns>True when the wall crosses the cut plane (or no filter applies).</returns>
        private static bool CrossesCutPlane(Wall wall, View view, WallViewFilter filter)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(CrossesCutPlane)}");

            if (!filter.HasCutPlane) return true;

            BoundingBoxXYZ wallBounds = wall.get_BoundingBox(view);
            // A wall with no bounding box in the view is kept, not dropped.
            if (wallBounds == null) return true;

            double tolerance = TOLERANCES.DOOR_CUT_PLANE_TOLERANCE_FT;
            // A wall is dropped only when it lies fully below or fully above the cut plane by more
            // than the tolerance. A wall touching the plane within the tolerance counts as
            // crossing it.
            if (wallBounds.Max.Z < filter.CutPlaneElevation - tolerance) return false;
            if (wallBounds.Min.Z > filter.CutPlaneElevation + tolerance) return false;

            return true;
        }

        /// <summary>
        /// Determines whether the given line segment intersects the
        /// active crop box XY bounds. Returns true when no filter applies.
        /// </summary>
        /// <param name="startPt">Start endpoint of the wall line.</param>
        /// <param name="endPt">End endpoint of the wall line.</param>
        /// <param name="filter">Resolved view filter with crop bounds.</param>
        /// <returns>True when the segment overlaps the crop region.</returns>
        private static bool WithinCropRegion(XYZ startPt, XYZ endPt, WallViewFilter filter)
        {
            Logger.LogDebug($"{nameof(WallSegmentCollector)}.{nameof(WithinCropRegion)}");

            if (!filter.HasCropBox) return true;

            double lineMinX = Math.Min(startPt.X, endPt.X);
            double lineMaxX = Math.Max(startPt.X, endPt.X);
            double lineMinY = Math.Min(startPt.Y, endPt.Y);
            double lineMaxY = Math.Max(startPt.Y, endPt.Y);

            // Bounds are compared inclusively, so a segment touching the crop edge still counts as
            // inside.
            bool outsideX = (lineMaxX < filter.CropMinX) || (lineMinX > filter.CropMaxX);
            if (outsideX) return false;

            bool outsideY = (lineMaxY < filter.CropMinY) || (lineMinY > filter.CropMaxY);
            if (outsideY) return false;

            return true;
        }
    }
}
