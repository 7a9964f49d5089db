/*
 * Exercises the interior auto-dimension solve and the settings around it, each test on a fresh
 * fixture. SolvePlan readies one plan as a solve view and adds walls and interior dimension lines
 * to it. Its Solve runs AddIntAutoDims in a transaction and reads back the dimensions in that
 * plan, and Faces turns their references into strings the tests can compare. The other tests call
 * the add-in's tools directly: override and opening-rule storage, the exterior add and delete
 * commands, crop-region wall collection, the settings dialog's project command and the spacing
 * round trip.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.EntityDao;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using Xunit;

/// <summary>
/// Auto-dimensioning: interior dimension lines as the solve places them in its solve
/// views, with walls whose faces the Revit stand-in makes from their location lines and widths.
/// </summary>
public class AutoDimJobTests
{
    /// <summary>
    /// Builds the document every solve test starts from. Walls and lines must be added after
    /// construction, because the plan's view range and solve-view tag are set up here and every
    /// wall takes Type.Id.
    /// </summary>
    private sealed class SolvePlan
    {
        public SolveFixture F = new SolveFixture();
        public WallType Type;

        public SolvePlan()
        {
            Type = F.Doc.AddElement(new WallType { Name = "Interior 4\"" });
            // GetViewRange gives a range object that changes nothing until it is handed back to
            // SetViewRange, so these steps run as one. They put the cut plane 4 above the plan's
            // own level.
            var range = ((ViewPlan)F.Plan).GetViewRange();
            range.SetLevelId(PlanViewPlane.CutPlane, ((ViewPlan)F.Plan).GenLevel.Id);
            range.SetOffset(PlanViewPlane.CutPlane, 4);
            ((ViewPlan)F.Plan).SetViewRange(range);
            // Tags the plan with an entity of the solve-view schema. Writing the entity changes
            // the document, hence the transaction around SetEntity.
            var tag = EntityDaoFactory.CreateFromSchema(SchemaProvider.SolveViewSchema());
            using (var t = new Transaction(F.Doc, "solve view")) { t.Start(); ElementDaoFactory.Create(F.Plan).SetEntity(tag); t.Commit(); }
        }

        /// <summary>A wall along the line, 6 in thick, its exterior face towards 'outside'.</summary>
        public Wall Wall(double x0, double y0, double x1, double y1, XYZ outside) => F.Doc.AddElement(new Wall
        {
            TypeId = Type.Id, Width = 0.5, Orientation = outside,
            Location = new LocationCurve(Line.CreateBound(new XYZ(x0, y0, 0), new XYZ(x1, y1, 0))),
            BoundingBox = SolveFixture.Box(System.Math.Min(x0, x1) - 0.25, System.Math.Min(y0, y1) - 0.25, System.Math.Max(x0, x1) + 0.25, System.Math.Max(y0, y1) + 0.25, 9)
        }, BuiltInCategory.OST_Walls);

        /// <summary>An interior auto-dimension line drawn in the plan.</summary>
        public DetailCurve DimLine(double x0, double y0, double x1, double y1)
        {
            DetailCurve line;
            using (var t = new Transaction(F.Doc, "line")) { t.Start(); line = F.Doc.Create.NewDetailCurve(F.Plan, Line.CreateBound(new XYZ(x0, y0, 0), new XYZ(x1, y1, 0))); t.Commit(); }
            AutoDimTools.SaveIntAutoDimLine(F.Doc, new IntAutoDimLine { DimensionLineId = line.Id, ExteriorOrientation = Orientation.None });
            return line;
        }

        public List<Dimension> Solve()
        {
            using (var t = new Transaction(F.Doc, "Solve")) { t.Start(); AutoDimTools.AddIntAutoDims(F.Doc, new List<ViewPlan> { (ViewPlan)F.Plan }); t.Commit(); }
            // A collector scoped to the plan's id sees only the dimensions in that view.
            return new FilteredElementCollector(F.Doc, F.Plan.Id).OfClass(typeof(Dimension)).Cast<Dimension>().ToList();
        }

        public static IEnumerable<string> Faces(Dimension d) => d.References.Cast<Reference>().Select(r => r.ConvertToStableRepresentation(d.Document));
    }

    [Fact]
    public void AnInteriorLineBecomesADimensionAcrossTheCoresOfTheWallsItCrosses()
    {
        var p = new SolvePlan();
        // Walls are 0.5 thick and centred on their location lines. The left wall spans x from
        // -0.25 to 0.25, the right from 9.75 to 10.25.
        var left = p.Wall(0, 0, 0, 10, new XYZ(-1, 0, 0));
        var right = p.Wall(10, 0, 10, 10, XYZ.BasisX);
        p.Wall(0, 10, 10, 10, XYZ.BasisY);
        var line = p.DimLine(-5, 5, 15, 5);

        var dim = Assert.Single(p.Solve());

        // Four references, left to right: both faces of the left wall, then the right wall's face
        // at 9.75 before its face at 10.25.
        Assert.Equal(new[] { left.UniqueId + ":-9999:2", left.UniqueId + ":-9999:3", right.UniqueId + ":-9999:3", right.UniqueId + ":-9999:2" }, SolvePlan.Faces(dim));
        // The segments follow the traced faces: 0.25 - (-0.25) = 0.5 across the left wall, 9.75 -
        // 0.25 = 9.5 between the walls, and 10.25 - 9.75 = 0.5 across the right wall.
        Assert.Equal(new double?[] { 0.5, 9.5, 0.5 }, dim.Segments.Cast<DimensionSegment>().Select(s => s.Value));
        Assert.False(line.IsValidObject);
    }

    [Fact]
    public void AWallLyingOnAnotherWallsFacesIsDimensionedOnceWhenTheLineHasAnOffset()
    {
        var p = new SolvePlan();
        var left = p.Wall(0, 0, 0, 10, new XYZ(-1, 0, 0));
        var right = p.Wall(10, 0, 10, 10, XYZ.BasisX);
        // This wall has the same x, width and direction as the right wall, over y 2 to 8. Where
        // the line crosses at y = 5, its faces lie on the right wall's faces.
        var stacked = p.Wall(10, 2, 10, 8, XYZ.BasisX);
        var line = p.DimLine(-5, 5, 15, 5);
        DetailCurve offset;
        using (var t = new Transaction(p.F.Doc, "offset")) { t.Start(); offset = p.F.Doc.Create.NewDetailCurve(p.F.Plan, Line.CreateBound(new XYZ(-5, 12, 0), new XYZ(15, 12, 0))); t.Commit(); }
        // Saves the same dimension line again, now pointing at the offset curve along y = 12; the
        // solve still yields a single dimension.
        AutoDimTools.SaveIntAutoDimLine(p.F.Doc, new IntAutoDimLine { DimensionLineId = line.Id, OffsetLineId = offset.Id, ExteriorOrientation = Orientation.None });

        var dim = Assert.Single(p.Solve());

        // The stacked wall contributes no reference of its own: the coincident faces appear once,
        // under the right wall.
        Assert.Equal(new[] { left.UniqueId + ":-9999:2", left.UniqueId + ":-9999:3", right.UniqueId + ":-9999:3", right.UniqueId + ":-9999:2" }, SolvePlan.Faces(dim));
    }

    [Fact]
    public void AWallsOverrideForTheViewDecidesWhichCoresItsDimensionsTake()
    {
        var p = new SolvePlan();
        var left = p.Wall(0, 0, 0, 10, new XYZ(-1, 0, 0));
        var right = p.Wall(10, 0, 10, 10, XYZ.BasisX);
        p.DimLine(-5, 5, 15, 5);
        // What the wall override window saves: the right wall takes only its interior core in this view.
        var opt = AutoDimTools.GetIntAutoDimWallOverride(right);
        opt.Elems.Add(right);
        var inPlan = opt.Views.Single(v => v.View.Id == p.F.Plan.Id);
        inPlan.IsChecked = true;
        inPlan.IntAutoDimWallMode = new EnumModel("", (int)IntAutoDimWallMode.InteriorCoreOnly);
        AutoDimTools.SaveIntAutoDimWallOverrides(p.F.Doc, opt);

        var dim = Assert.Single(p.Solve());

        // Only the right wall's face at x = 9.75, the side away from its exterior orientation,
        // remains. The left wall has no override and keeps both faces.
        Assert.Equal(new[] { left.UniqueId + ":-9999:2", left.UniqueId + ":-9999:3", right.UniqueId + ":-9999:3" }, SolvePlan.Faces(dim));
    }

    [Fact]
    public void AnOpeningsRuleKeepsItsOtherConditionsWhenOneConditionsViewIsDeleted()
    {
        var f = new SolveFixture();
        var door = f.Doc.AddElement(new FamilyInstance(), BuiltInCategory.OST_Doors);
        var gone = f.Doc.AddElement(new ViewPlan { Name = "Gone" });
        var opt = new ExtOpeningAutoDim();
        opt.Elems.Add(door);
        opt.Conditions[0].SelView = f.Plan;
        opt.Conditions[0].Rule = "A";
        opt.Conditions.Add(new ExtOpeningAutoDimCond(opt, "B") { SelView = gone });
        AutoDimTools.SaveExtOpeningAutoDims(f.Doc, opt);
        // The view is deleted after the rule is saved, so the read meets a stored condition whose
        // view no longer exists.
        using (var t = new Transaction(f.Doc, "delete view")) { t.Start(); f.Doc.Delete(gone.Id); t.Commit(); }

        var read = AutoDimTools.GetExtOpeningAutoDim(f.Doc, door);

        Assert.Equal(new[] { "A" }, read.Conditions.Select(c => c.Rule));
        Assert.Equal(f.Plan.Name, read.Conditions[0].ViewName);
    }

    [Fact]
    public void ExteriorStringsAreNotAddedTwiceAndComeOffWithTheirMarkersShownAgain()
    {
        var p = new SolvePlan();
        p.F.UiApp.Activate(p.F.Doc);
        var family = p.F.Doc.AddElement(new Family { Name = "AutoDim(GarbeRen)" });
        var symbol = p.F.Doc.AddElement(new FamilySymbol { Family = family }, BuiltInCategory.OST_GenericAnnotation);
        FamilyInstance Marker()
        {
            var m = p.F.Doc.AddElement(new FamilyInstance { TypeId = symbol.Id, OwnerViewId = p.F.Plan.Id }, BuiltInCategory.OST_GenericAnnotation);
            m.AddParameter("Show", StorageType.Integer, 0);
            return m;
        }
        // A view whose exterior strings were added: markers hidden, a string between them, and an
        // interior dimension between two walls.
        var front = Marker();
        var back = Marker();
        Dimension Between(Element a, Element b)
        {
            var refs = new ReferenceArray();
            refs.Append(new Reference(a));
            refs.Append(new Reference(b));
            return p.F.Doc.Create.NewDimension(p.F.Plan, Line.CreateBound(XYZ.Zero, new XYZ(10, 0, 0)), refs);
        }
        var exterior = Between(front, back);
        var interior = Between(p.Wall(0, 0, 0, 10, XYZ.BasisX), p.Wall(10, 0, 10, 10, XYZ.BasisX));
        var told = new List<string>();
        // Messages are kept in the order shown. Index 0 is the add command's and index 1 the
        // delete command's, provided each command shows one message.
        p.F.UiApp.DialogBoxShowing += (s, e) => told.Add(e.Message);

        p.F.UiApp.RunCommand(new GarbeRen.Revit.Commands.AddExteriorAutoDims(), out _);
        p.F.UiApp.RunCommand(new GarbeRen.Revit.Commands.DeleteExteriorAutoDims(), out _);

        Assert.Equal("Exterior dimensions have already been added to the active view.", told[0]);
        // The counts cover one dimension, the string between the markers, and the two markers; the
        // wall dimension is not touched.
        Assert.StartsWith("Exterior auto dimensions REMOVED.\r\n1 dimensions deleted.\r\n2 annotation families restored.", told[1]);
        Assert.False(exterior.IsValidObject);
        Assert.True(interior.IsValidObject);
        Assert.All(new[] { front, back }, m => Assert.Equal(1, m.LookupParameter("Show").AsInteger()));
    }

    [Fact]
    public void AWallInsideATurnedCropRegionIsStillCollected()
    {
        var p = new SolvePlan();
        var wall = p.Wall(5, -2, 5, 2, XYZ.BasisX);
        // A 20 ft square crop turned 45 degrees: (5, 0) lies well inside it.
        p.F.Plan.CropBox = new BoundingBoxXYZ { Min = new XYZ(-10, -10, -1), Max = new XYZ(10, 10, 20), Transform = Transform.CreateRotation(XYZ.BasisZ, System.Math.PI / 4) };
        // The crop square spans 10 either side of its centre, so its inscribed circle has radius
        // 10. The point (5, 0) is 5 from the centre and lies inside at any rotation.
        p.F.Plan.CropBoxActive = true;

        Assert.Same(wall, Assert.Single(WallSegmentCollector.CollectWallSegments(p.F.Doc, p.F.Plan)).Wall);
    }

    [Fact]
    public void AProjectOverrideLeavesTheModeOfAViewThatIgnoresProjectSettings()
    {
        var f = new SolveFixture();
        var type = f.Doc.AddElement(new WallType { Name = "Interior 4\"" });
        var viewMode = new EnumModel("View", 1);
        // The row keeps its own mode object, so Assert.Same can tell whether the command replaced
        // it.
        var row = new WallTypeModel(type) { IntAutoDimWallMode = viewMode };
        var view = new ViewModel(f.Plan) { IsChecked = true, IgnoreProjIntAutoDimWallTypes = true, IntAutoDimWallTypes = new System.Collections.ObjectModel.ObservableCollection<WallTypeModel> { row } };
        var group = new ViewGroup("Plans");
        group.Views.Add(view);
        var dialog = new GarbeRen.Revit.Views.AutoDimSettings(f.Doc) { IntAutoDimViewGroups = new System.Collections.ObjectModel.ObservableCollection<ViewGroup> { group } };

        // The command is handed a different row object for the same type, so it reaches the view's
        // row through the dialog's groups. It marks that row as checked at project level but
        // leaves the view's mode alone.
        dialog.ProjIntAutoDimWallTypesClickCommand.Execute(new WallTypeModel(type) { IsCheckedProjectLevel = true, IntAutoDimWallMode = new EnumModel("Project", 2) });

        Assert.True(row.IsCheckedProjectLevel);
        Assert.Same(viewMode, row.IntAutoDimWallMode);
    }

    [Fact]
    public void AnExteriorOffsetSavedInAnImperialProjectIsReadBackInInches()
    {
        var f = new SolveFixture();
        var spacing = new AutoDimSpacing("", f.Doc);
        spacing.FrontOffset.UserInputTypeDouble = 24;
        // The spacing is saved at project level and read back with the second argument true, the
        // case the test's name calls an imperial project.
        SettingTools.SaveProjectAutoDimSpacing(f.Doc, spacing);

        // The exterior auto dims take the offset in inches and divide it by 12: a row 2 ft out.
        Assert.Equal(24, SettingTools.GetProjectAutoDimSpacing(f.Doc, true).FrontOffset.ValueInternalUnit);
    }
}
