using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.Revit;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.ViewModels;
using Xunit;

/// <summary>
/// Multifamily: the solve data kept on the strip drawing, what Edit Multifamily re-solves,
/// and the unit offsets typed in the dialog.
/// </summary>
public class MultifamilyTests
{
    [Fact]
    public void EditingAStripReSolvesOnlyTheUnitsThatChanged()
    {
        var f = new SolveFixture();
        var general = new GeneralTabViewModel { JobName = "Row 4" };
        UnitTabViewModel Unit(int n, string file) => new UnitTabViewModel(n) { ProjectFile = file, VerticalUnitOffset = "0' 0\"", IsUseGeneralSettingsForJobSection = true };
        var units = new List<UnitTabViewModel> { Unit(1, "A.rvt"), Unit(2, "B.rvt") };
        MultiFamilyTools.SaveMultiFamilySolveData(f.Doc, MultiFamilyTools.CreateSolveDataFromViewModels(general, units, new List<string> { "a", "b" }));

        // Edit Multifamily reopens the strip: unit 1 moves, unit 2 takes another plan, unit 3 is new.
        var stored = MultiFamilyTools.GetMultiFamilySolveData(f.Doc);
        units[0].VerticalUnitOffset = "2' 6\"";
        units[1].ProjectFile = "C.rvt";
        units.Add(Unit(3, "A.rvt"));
        var changes = MultiFamilyTools.DetectChanges(stored, units, general);

        Assert.Equal(new[] { (false, true), (true, true), (true, true) }, changes.Select(c => (c.NeedsResolve, c.NeedsRepositioning)));
        // A renamed job re-solves every unit that takes the general job details.
        general.JobName = "Row 5";
        Assert.True(MultiFamilyTools.DetectChanges(stored, units.Take(1).ToList(), general).Single().NeedsResolve);
        // Offsets are typed as feet and inches; the sign is read from the text, so -0' 6" is -0.5 ft.
        var handler = new SolveHandler();
        Assert.Equal(2.5, handler.ConvertToDecimalFeetForMultifamilySolve(units[0].VerticalUnitOffset));
        Assert.Equal(-0.5, handler.ConvertToDecimalFeetForMultifamilySolve("-0' 6\""));
        Assert.Equal(0, handler.ConvertToDecimalFeetForMultifamilySolve(" "));
    }

    [Fact]
    public void AnOffsetOfWholeFeetHasNoInchesPart()
    {
        var handler = new SolveHandler();
        Assert.Equal(10, handler.ConvertToDecimalFeetForMultifamilySolve("10'"));
        Assert.Equal(-3, handler.ConvertToDecimalFeetForMultifamilySolve("-3"));
    }

    [Fact]
    public void EditMultifamilyLinksTheUnitsIntoTheStripAtTheirOffsets()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        var general = new GeneralTabViewModel { JobName = "Row 4", AssemblyTemplate = f.Spec };
        UnitTabViewModel Unit(int n, string frontBack) => new UnitTabViewModel(n) { ProjectFile = "A.rvt", VerticalUnitOffset = "0' 0\"", FrontBackUnitOffset = frontBack, IsUseGeneralSettingsForJobSection = true };
        var units = new List<UnitTabViewModel> { Unit(1, "0' 0\""), Unit(2, "10' 0\"") };
        var solved = new List<string> { Path.Combine(f.Dir, "1.rvt"), Path.Combine(f.Dir, "2.rvt") };
        solved.ForEach(p => File.WriteAllText(p, ""));

        // Nothing changed since the last solve: each solved unit is measured and linked again, then moved by its offsets.
        new SolveMultiFamilyProgressViewModel(f.UiApp, units, general, SolveRequest.EditMultiFamily, MultiFamilyTools.CreateSolveDataFromViewModels(general, units, solved)).OnLoaded();
        f.UiApp.RaiseIdling();

        Assert.Equal(new[] { 0.0, 10.0 }, new FilteredElementCollector(f.Doc).OfClass(typeof(RevitLinkInstance)).Select(i => ((LocationPoint)i.Location).Point.Y));
    }

    [Fact]
    public void InsertMultifamilyFamilyLoadsTheShippedFamily()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);

        // The confirmation is a WPF message box, which the stand-in refuses to show.
        var shown = ShownMessages.During(() => Assert.Throws<InvalidOperationException>(() => f.UiApp.RunCommand(new InsertMultifamilyRFA(), out _)));

        Assert.StartsWith("Annotation family 'MultiFam(GarbeRen)' has been loaded", shown[0]);
        Assert.Single(new FilteredElementCollector(f.Doc).OfClass(typeof(Family)), e => e.Name == "MultiFam(GarbeRen)");
    }
}
