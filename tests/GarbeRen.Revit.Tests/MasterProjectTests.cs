using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Revit;
using Xunit;

/// <summary>
/// The master-project "village" from a base plan: the placement the Option Assistant
/// hands to MasterProjectService once its dialogs have given a quadrant, a rule code and copies,
/// and the village grid it keeps on the project.
/// </summary>
public class MasterProjectTests
{
    /// <summary>A reference plane not tied to a scope box, as the dialogs pick them.</summary>
    private static ReferencePlane Plane(SolveFixture f, XYZ bubble, XYZ free, XYZ normal)
    {
        var rp = f.Doc.AddElement(new ReferencePlane { BubbleEnd = bubble, FreeEnd = free, Normal = normal }, BuiltInCategory.OST_CLines);
        rp.AddParameter("Scope Box", StorageType.ElementId, ElementId.InvalidElementId, BuiltInParameter.DATUM_VOLUME_OF_INTEREST);
        return rp;
    }

    [Fact]
    public void ABasePlanMovesIntoItsQuadrantWithAScopeBoxOptionAndCopies()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        Wall Along(double x0, double y0, double x1, double y1) => f.Doc.AddElement(new Wall
        {
            Location = new LocationCurve(Line.CreateBound(new XYZ(x0, y0, 0), new XYZ(x1, y1, 0))),
            BoundingBox = SolveFixture.Box(x0, y0, x1, y1 + 1, 10)
        }, BuiltInCategory.OST_Walls);
        // The project origin: two To planes crossing at (10, 20).
        var toX = Plane(f, new XYZ(10, 0, 0), new XYZ(10, 1, 0), XYZ.BasisX);
        var toY = Plane(f, new XYZ(0, 20, 0), new XYZ(1, 20, 0), XYZ.BasisY);
        f.ScopeBox(0, 0, 40, 40, "A").ScopeBox.AddParameter("Name", StorageType.String, "Base plan", BuiltInParameter.VOLUME_OF_INTEREST_NAME);
        var front = Along(0, 0, 20, 0);
        var side = Along(20, 0, 20, 20);
        front.Pinned = true;
        // What the grid picker offers: the quadrants about the origin, with the project's grid settings.
        var origin = new XYZ(10, 20, 0);
        var quadrant = VillageGridManager.BuildAllQuadrants(VillageGridManager.LoadGridSettings(f.Doc), origin, VillageGridManager.LoadQuadrants(f.Doc))
            .Single(q => q.Position == QuadrantPosition.UpperRight);
        var ctx = new MasterProjectContext
        {
            Doc = f.Doc, RuleCode = "LOT1", DisplayName = "Lot 1", CollectedElemIds = new List<ElementId> { front.Id, side.Id },
            ToPlaneX = toX, ToPlaneY = toY, TargetQuadrant = quadrant, CopyCount = 1, CopyGapFeet = 110, StackDirection = ChildStackDirection.Right
        };

        Assert.True(MasterProjectService.PlaceQuadrant(ctx), ctx.ErrorMessage);

        // The quadrant centre lies 300 ft right and up of the origin; the plan moves there, pinned or not.
        var centre = new XYZ(310, 320, 0);
        Assert.True(((LocationCurve)front.Location).Curve.GetEndPoint(0).IsAlmostEqualTo(centre - origin));
        // The placement and its copy 110 ft to the right each get a scope box whose option holds
        // the rule and moves the box's contents from its From planes' crossing back to the origin.
        var options = OptionTools.GetScopeBoxOptions(f.Doc, null).Where(o => o.Conditions[0].Rule != "A").OrderBy(o => o.Conditions[0].Rule).ToList();
        Assert.Equal(new[] { "LOT1", "LOT1_COPY1" }, options.Select(o => o.Conditions[0].Rule));
        Assert.True(options[0].Conditions[0].xyzFrom.IsAlmostEqualTo(centre));
        Assert.True(options[1].Conditions[0].xyzFrom.IsAlmostEqualTo(centre + new XYZ(110, 0, 0)));
        Assert.All(options, o => Assert.True(o.Conditions[0].xyzTo.IsAlmostEqualTo(origin)));
        Assert.Equal(new[] { "MP From X - Lot 1", "MP From Y - Lot 1" }, OptionTools.GetScopeBoxPlanes(f.Doc, options[0].ScopeBox.Id).Select(p => p.Name).OrderBy(n => n));
        Assert.Equal(new[] { 300.0, 320, 410, 430 }, new FilteredElementCollector(f.Doc).OfClass(typeof(Wall)).Select(w => ((LocationCurve)w.Location).Curve.GetEndPoint(0).X).OrderBy(x => x));
        // The rule codes become options of the settings file, in a group of their own.
        var added = GarbeRenXml.GetOptSels(f.Spec, true).Where(o => o.Code.StartsWith("LOT1")).ToList();
        Assert.Equal(new[] { "LOT1", "LOT1_COPY1" }, added.Select(o => o.Code).OrderBy(c => c));
        Assert.All(added, o => Assert.Equal("Master Project", o.OptGroup.Name));
        // The village grid remembers the quadrant's placements for the next run.
        var saved = Assert.Single(VillageGridManager.LoadQuadrants(f.Doc));
        Assert.Equal(QuadrantPosition.UpperRight, saved.Position);
        Assert.Equal(new[] { ("LOT1", 310.0), ("LOT1_COPY1", 420.0) }, saved.Placements.Select(p => (p.RuleCode, p.CenterX)));
        Assert.Equal(options[0].ScopeBox.Id, saved.Placements[0].ScopeBoxId);
    }

    [Fact]
    public void AChildOptionRunThatMakesNoChildKeepsTheOriginalGeometry()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        var toX = Plane(f, new XYZ(10, 0, 0), new XYZ(10, 1, 0), XYZ.BasisX);
        var toY = Plane(f, new XYZ(0, 20, 0), new XYZ(1, 20, 0), XYZ.BasisY);
        f.ScopeBox(0, 0, 40, 40, "A").ScopeBox.AddParameter("Name", StorageType.String, "Base plan", BuiltInParameter.VOLUME_OF_INTEREST_NAME);
        var wall = f.Doc.AddElement(new Wall
        {
            Location = new LocationCurve(Line.CreateBound(new XYZ(0, 0, 0), new XYZ(20, 0, 0))),
            BoundingBox = SolveFixture.Box(0, 0, 20, 1, 10)
        }, BuiltInCategory.OST_Walls);
        var ctx = new MasterProjectContext
        {
            Doc = f.Doc, Mode = MasterProjectPlacementMode.AddChildOption, RuleCode = "LOT1", DisplayName = "Lot 1",
            CollectedElemIds = new List<ElementId> { wall.Id }, ToPlaneX = toX, ToPlaneY = toY, ChildCount = 0
        };

        MasterProjectService.PlaceQuadrant(ctx);

        // No child holds a copy, so the collected wall stays in the model.
        Assert.NotNull(f.Doc.GetElement(wall.Id));
    }

    [Fact]
    public void TheGridCodecKeepsSeparatorsInNamesAndReadsTheOlderLayout()
    {
        var record = new QuadrantRecord { Position = QuadrantPosition.LowerLeft, CentreX = -290.5, CentreY = -280, StackDirection = ChildStackDirection.Up };
        record.Placements.Add(new PlacementRecord { RuleCode = "A;B", DisplayName = "Lot 1|2 ~ 50%", CentreX = 1.25, CentreY = 2, ScopeBoxId = 42 });

        var read = Assert.Single(VillageGridCodec.DecodeQuadrants(VillageGridCodec.EncodeQuadrants(new[] { record })));

        Assert.Equal((QuadrantPosition.LowerLeft, -290.5, ChildStackDirection.Up), (read.Position, read.CentreX, read.StackDirection));
        var placement = Assert.Single(read.Placements);
        Assert.Equal(("A;B", "Lot 1|2 ~ 50%", 1.25, 42L), (placement.RuleCode, placement.DisplayName, placement.CentreX, placement.ScopeBoxId));
        // Records written before stack directions were kept: count straight after the occupied flag.
        var legacy = Assert.Single(VillageGridCodec.DecodeQuadrants("UpperLeft|-3|4|True|1|R~Bay~1.5~2~7"));
        Assert.Equal(ChildStackDirection.Down, legacy.StackDirection);
        Assert.Equal("Bay", Assert.Single(legacy.Placements).DisplayName);
    }
}
