using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Exterior auto-dimensioning of one plan view: the view's settings (or the project's where the
    /// view has none), the AutoDim(GarbeRen) markers, the exterior openings, the interior walls and
    /// the interior lines assigned to a side are gathered, each of the four sides is dimensioned by
    /// AddExtSideDims, and the dimension texts are then relocated.
    /// </summary>
    public sealed partial class AutoDimTools
    {
        private const string AutoDimFamilyName = "AutoDim(GarbeRen)";

        /// <summary>
        /// The Add Exterior Auto Dimensions command: dimensions the plan view with the project's
        /// settings, outside any solve (no option is selected, so only the rules that hold without
        /// one apply), and then hides its markers so the view is not dimensioned twice. Runs in the
        /// caller's transaction.
        /// </summary>
        public static void AddExtAutoDimsToView(Document doc, ViewPlan view)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(AddExtAutoDimsToView)}");
            CreateExtAutoDimsForView(doc, view, new List<OptSel>(), GetExtAutoDimDefaults(doc), true);
        }

        /// <summary>
        /// Places the exterior dimensions of one plan view from its shown markers, for the given
        /// option selections. With hideMarkers the markers used are hidden afterwards; the solve
        /// passes false and hides the markers of all its views at the end. A view without shown
        /// markers is left as it is.
        /// </summary>
        public static void CreateExtAutoDimsForView(Document doc, ViewPlan view, List<OptSel> OptSels, ExtAutoDimDefaults defaults, bool hideMarkers)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(CreateExtAutoDimsForView)}");

            List<AnnotationSymbol> markers = new FilteredElementCollector(doc, view.Id)
                .OfCategory(BuiltInCategory.OST_GenericAnnotation)
                .OfClass(typeof(FamilyInstance))
                .OfType<AnnotationSymbol>()
                .Where(marker => ((FamilySymbol)marker.AnnotationSymbolType).Family.Name == AutoDimFamilyName)
                .Where(marker =>
                {
                    Parameter show = marker.LookupParameter(GarbeRenDefaults.AutoDimShowParam);
                    return show == null || show.AsInteger() != GarbeRenDefaults.AutoDimHidden;
                })
                .ToList();
            if (markers.Count == 0)
                return;

            // Markers of the older family have no Show parameter and give their references through
            // tick-mark lines instead of nested reference points.
            bool useOldFamily = markers.Any(marker => marker.LookupParameter(GarbeRenDefaults.AutoDimShowParam) == null);
            var autoDims = new List<AutoDimModel>();
            AddAutoDimAnnotationSymbol(new List<ElementId>(), autoDims, markers);

            ViewModel vm = GetExtAutoDimViewModel(doc, view, defaults);

            var walls = new List<WallModel>();
            new ExteriorAutoDimWallCollectorStrategy().CollectAutoDimWalls(doc, view, GetCutElevation(doc, view), walls);

            List<ExtOpeningAutoDimCond> openings = GetExtOpeningAutoDims(doc, null, view)
                .Where(opt => opt.Conditions != null)
                .SelectMany(opt => opt.Conditions)
                .Where(cond => cond.ViewId != null && cond.ViewId == view.Id && OptionRule.SolveRule(OptSels, cond.Rule))
                .ToList();

            var lineSchema = SchemaProvider.InteriorAutoDimLineSchema();
            List<CurveElement> sideLines = new FilteredElementCollector(doc, view.Id)
                .OfCategory(BuiltInCategory.OST_Lines)
                .OfType<CurveElement>()
                .Where(line => ElementDaoFactory.Create(line).GetEntity(lineSchema).IsValid())
                .ToList();

            foreach (Orientation ornt in new[] { Orientation.Front, Orientation.Back, Orientation.Left, Orientation.Right })
            {
                var sideOpenings = openings.Where(cond => IsOnSide(cond, ornt)).ToList();
                var intDimLines = sideLines
                    .Where(line => line.IsValidObject && GetIntAutoDimLine(line).ExteriorOrientation == ornt)
                    .ToList();

                DimensionModel dmOverall = null;
                DimensionModel dmJogs = null;
                List<DimensionModel> dmOpgs = null;
                List<DimensionModel> dmIntWalls = null;
                try
                {
                    AddExtSideDims(doc, OptSels, vm, ornt, autoDims, sideOpenings, walls, intDimLines,
                        GetHideOverall(vm, ornt), GetHideOverallRule(vm, ornt), useOldFamily,
                        ref dmOverall, ref dmJogs, ref dmOpgs, ref dmIntWalls);
                    RelocateExtAutoDims(doc, vm, dmOverall, dmJogs, dmOpgs, dmIntWalls, ornt);
                }
                catch (Exception ex)
                {
                    // One side failing leaves the others to be dimensioned.
                    Logger.LogWarning(ex);
                }
            }

            if (hideMarkers)
                HideAutoDimFamilies(doc, markers.Select(marker => marker.Id).ToList());
        }

        /// <summary>
        /// The view's auto-dimension settings, completed from the project's: a view that stores no
        /// exterior wall dimension type has no settings of its own and takes all of the project's.
        /// </summary>
        private static ViewModel GetExtAutoDimViewModel(Document doc, ViewPlan view, ExtAutoDimDefaults defaults)
        {
            var vm = new ViewModel(view);
            vm.GetAutoDimSettings(doc);
            bool viewHasSettings = vm.AutoDimWallType != null;

            vm.AutoDimWallType ??= defaults.WallType;
            vm.AutoDimOpeningType ??= defaults.OpeningType;
            vm.AutoDimInteriorType ??= defaults.InteriorType;
            vm.AutoDimSpacing ??= defaults.Spacing;

            if (!viewHasSettings)
            {
                vm.ExtWallAutoDimHideDims.UserInputTypeString = defaults.ExtWallHideDims;
                vm.ExtOpgAutoDimHideDims.UserInputTypeString = defaults.ExtOpgHideDims;
                vm.IntAutoDimHideDims.UserInputTypeString = defaults.IntHideDims;
                vm.ExtWallAutoDimRelocateDims = defaults.ExtWallRelocateDims;
                vm.ExtWallAutoDimRelocateWidthFactor = defaults.ExtWallRelocateWidthFactor;
                vm.ExtWallAutoDimRelocateHeightFactor = defaults.ExtWallRelocateHeightFactor;
                vm.ExtOpgAutoDimRelocateDims = defaults.ExtOpgRelocateDims;
                vm.ExtOpgAutoDimRelocateWidthFactor = defaults.ExtOpgRelocateWidthFactor;
                vm.ExtOpgAutoDimRelocateHeightFactor = defaults.ExtOpgRelocateHeightFactor;
                vm.IntAutoDimRelocateDims = defaults.IntRelocateDims;
                vm.IntAutoDimRelocateWidthFactor = defaults.IntRelocateWidthFactor;
            }
            IntAutoDimWallModeResolver.EnsureValidIntAutoDimWallMode(vm, defaults.IntWallMode);
            return vm;
        }

        /// <summary>The elevation of the view's cut plane (its level's elevation plus the cut offset).</summary>
        private static double GetCutElevation(Document doc, ViewPlan view)
        {
            PlanViewRange range = view.GetViewRange();
            Level level = doc.GetElement(range.GetLevelId(PlanViewPlane.CutPlane)) as Level ?? view.GenLevel;
            return level.Elevation + range.GetOffset(PlanViewPlane.CutPlane);
        }

        private static bool IsOnSide(ExtOpeningAutoDimCond cond, Orientation ornt)
        {
            switch (ornt)
            {
                case Orientation.Front: return cond.IsFront;
                case Orientation.Back: return cond.IsBack;
                case Orientation.Left: return cond.IsLeft;
                case Orientation.Right: return cond.IsRight;
                default: return false;
            }
        }

        /// <summary>
        /// The line style the older AutoDim family draws its tick marks with: the Generic
        /// Annotations subcategory named for tick marks. Null when the model has none.
        /// </summary>
        public static GraphicsStyle GetAutoDimTickMarkLineStyle(Document doc)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetAutoDimTickMarkLineStyle)}");
            Category annotations = Category.GetCategory(doc, BuiltInCategory.OST_GenericAnnotation);
            if (annotations == null)
                return null;
            foreach (Category sub in annotations.SubCategories)
            {
                if (sub.Name.IndexOf("Tick Mark", StringComparison.OrdinalIgnoreCase) >= 0)
                    return sub.GetGraphicsStyle(GraphicsStyleType.Projection);
            }
            return null;
        }

        /// <summary>
        /// The reference a dimension takes at a marker for the given side. For the current family
        /// it is the marker's nested reference point with the side's index (refIndex); for the
        /// older family it is a tick-mark line across the dimension direction (vertical for front
        /// and back, horizontal for left and right), in the tick-mark style when there is one. Null
        /// when the marker gives none.
        /// </summary>
        public static Reference GetExtAutoDimMarkerReference(Document doc, View view, Orientation ornt, string refIndex, AutoDimModel adm, bool useOldFamily, GraphicsStyle tickMarkLineStyle)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetExtAutoDimMarkerReference)}");
            try
            {
                if (!useOldFamily)
                {
                    string nestedUid = GetAnnotationCenterRefNestedUid(doc, adm.UniqueId, refIndex, view);
                    if (nestedUid == null)
                        return null;
                    return Reference.ParseFromStableRepresentation(doc, adm.UniqueId + INST_REF_INDEX + nestedUid + refIndex);
                }

                var marker = doc.GetElement(adm.UniqueId) as FamilyInstance;
                GeometryElement geometry = marker?.get_Geometry(BuildReferenceGeometryOptions(view));
                if (geometry == null)
                    return null;
                bool wantVertical = IsHorizontal(ornt);
                foreach (GeometryInstance instance in geometry.OfType<GeometryInstance>())
                {
                    foreach (Line line in instance.GetInstanceGeometry().OfType<Line>())
                    {
                        if (line.Reference == null)
                            continue;
                        if (tickMarkLineStyle != null && line.GraphicsStyleId != tickMarkLineStyle.Id)
                            continue;
                        bool vertical = Math.Abs(line.Direction.X) < 1e-9;
                        bool horizontal = Math.Abs(line.Direction.Y) < 1e-9;
                        if (wantVertical ? vertical : horizontal)
                            return line.Reference;
                    }
                }
                return null;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                return null;
            }
        }
    }
}
