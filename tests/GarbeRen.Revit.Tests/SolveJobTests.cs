using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using Xunit;

/// <summary>
/// The solve engine (jobs 16-17) through the code the solve windows' handler runs: the model is
/// prepared by SolveHandler.ProcessProjectFile and solved by SolveTools.SolveProject.
/// </summary>
public class SolveJobTests
{
    [Fact]
    public void SolvingTheActiveProjectKeepsOnlyWhatTheSelectionsAllow()
    {
        var f = new SolveFixture();
        var kept = f.Wall("A");
        var removed = f.Wall("B");
        var plain = f.Wall(null);

        var items = new List<SolveItems>();
        new SolveHandler().ProcessProjectFile(null, f.Doc, f.UiApp, ref items);
        SolveTools.SolveProject(f.Doc, f.Spec, new List<OptSel> { new OptSel("A") }, false, false, _docInformation: items[0]);

        Assert.False(f.App.sl.Failed, string.Join("; ", f.App.sl.GarbeRenFailureMessages.Select(m => m.Message)));
        Assert.True(kept.IsValidObject);
        Assert.False(removed.IsValidObject);
        Assert.True(plain.IsValidObject);
    }
}

/// <summary>A project beside its garberen.xml (options A and B of group EXT), open in a session.</summary>
internal class SolveFixture
{
    public readonly string Dir;
    public readonly string Spec;
    public readonly Document Doc;
    public readonly UIApplication UiApp;
    public readonly View Plan;
    public readonly ExtApp App;

    public SolveFixture()
    {
        Dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
        Spec = Path.Combine(Dir, "garberen.xml");
        GarbeRenXml.CreateNewFileIfDontExist(Spec);
        var ext = new OptGroup("1", "Exterior", "", false, false) { Code = "EXT" };
        GarbeRenXml.AddOptGroup(Spec, ext);
        GarbeRenXml.AddOptSel(Spec, new OptSel("A", "Brick", "", "A", false, ext));
        GarbeRenXml.AddOptSel(Spec, new OptSel("B", "Siding", "", "B", false, ext));

        var app = new Application();
        UiApp = new UIApplication(app);
        Doc = app.OpenDocumentFile(Path.Combine(Dir, "House.rvt"));
        var level = Level.Create(Doc, 0);
        Plan = ViewPlan.Create(Doc, ElementId.InvalidElementId, level.Id);
        Doc.ActiveView = Plan;
        App = new ExtApp { sl = new SolveLog(SolveRequest.SolveActiveProject) };
        typeof(ExtApp).GetField("thisApp", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic).SetValue(null, App);
    }

    /// <summary>A wall whose object option keeps it only where the rule holds (none: always kept).</summary>
    public Wall Wall(string rule)
    {
        var wall = Doc.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        if (rule != null)
        {
            string err = "";
            OptionTools.SaveObjectOption(Doc, new ObjectOpt { Elem = wall, Rule = rule }, ref err);
            Assert.Equal("", err);
        }
        return wall;
    }
}
