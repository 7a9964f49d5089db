using System;
using System.IO;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit;


/// <summary>
/// A saved project in a folder of its own with its garberen.xml beside it (group EXT with options
/// A and B; label distances as the settings window saves them), open and active in a Revit session with a floor plan as its active view, and the
/// settings-file access that the add-in's start sets up.
/// </summary>
internal static class RevitSession
{
    internal static (Document doc, UIApplication app) Open()
    {
        string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
        GarbeRenXml.garbeRenXmlStateService = new GarbeRenXmlStateService();
        string spec = Path.Combine(dir, "garberen.xml");
        GarbeRenXml.CreateNewFileIfDontExist(spec);
        var ext = new OptGroup("1", "Exterior", "", false, false) { Code = "EXT" };
        GarbeRenXml.AddOptGroup(spec, ext);
        GarbeRenXml.AddOptSel(spec, new OptSel("A", "Brick", "", "A", false, ext));
        GarbeRenXml.AddOptSel(spec, new OptSel("B", "Siding", "", "B", false, ext));
        GarbeRenXml.SaveProjectSettings(spec, new ProjectSettings(false, GarbeRen.Revit.GarbeRenDefaults.CenterLabelMaxObjectExtents, GarbeRen.Revit.GarbeRenDefaults.GroupLabelsMaxObjectDistance));

        var app = new UIApplication(new Application());
        var doc = new Document(app.Application, Path.Combine(dir, "House.rvt"));
        doc.ActiveView = doc.AddElement(new ViewPlan { Name = "Level 1" });
        app.Activate(doc);
        return (doc, app);
    }

    /// <summary>A wall one foot square in plan, at x.</summary>
    internal static Wall AddWall(Document doc, double x, string comments = null)
    {
        var wall = doc.AddElement(new Wall { BoundingBox = new BoundingBoxXYZ { Min = new XYZ(x, 0, 0), Max = new XYZ(x + 1, 1, 0) } }, BuiltInCategory.OST_Walls);
        if (comments != null) wall.AddParameter("Comments", StorageType.String, comments);
        return wall;
    }

    internal static void SaveObjectOption(Document doc, string rule, params Element[] elems)
    {
        var opt = new GarbeRen.Revit.Models.ObjectOpt { Elem = elems[0], Rule = rule };
        foreach (var e in elems) opt.Elems.Add(e);
        OptionTools.SaveObjectOptions(doc, opt);
    }
}
