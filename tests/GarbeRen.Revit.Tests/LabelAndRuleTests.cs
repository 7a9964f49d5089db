/*
 * Drives the option-label and rule commands as the ribbon would. Each test opens a session, adds
 * walls or text notes with saved options, selects some in the active view and runs a command
 * through the app. Labels reads every text note in the document, which is how the tests see the
 * labels the commands add and remove. The last test calls a scope-box condition's arc method
 * directly.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit;
using GarbeRen.Revit.Commands;
using Xunit;

/// <summary>
/// Option labels and the rule tools, run as the ribbon runs their commands on the
/// elements selected in the active view.
/// </summary>
public class LabelAndRuleTests
{
    /// <summary>
    /// Collects from the whole document, so text notes the tests create themselves are counted too
    /// unless filtered out.
    /// </summary>
    private static List<TextNote> Labels(Document doc) => new FilteredElementCollector(doc).OfClass(typeof(TextNote)).Cast<TextNote>().ToList();

    [Fact]
    public void LabelsAreAddedForTheSelectionAndRemoved()
    {
        var (doc, app) = RevitSession.Open();
        var w1 = RevitSession.AddWall(doc, 0);
        var w2 = RevitSession.AddWall(doc, 2);
        // The walls at x 0 and 2 sit close together and the one at 40 stands apart, which gives
        // two groups.
        var far = RevitSession.AddWall(doc, 40);
        RevitSession.SaveObjectOption(doc, "A", w1, w2, far);
        app.ActiveUIDocument.Selection.SetElementIds(new[] { w1.Id, w2.Id, far.Id });

        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, app.RunCommand(new AddAllOptionLabels(), out _));

        // Elements near each other share one label, with a leader to each.
        var labels = Labels(doc);
        Assert.Equal(new[] { "Keep If A", "Keep If A" }, labels.Select(l => l.Text));
        // One label leads to the two close walls, the other to the far wall alone.
        Assert.Equal(new[] { 2, 1 }, labels.Select(l => l.GetLeaders().Count));

        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, app.RunCommand(new DeleteAllOptionLabels(), out _));
        // After the delete command, no text note remains anywhere in the document.
        Assert.Empty(Labels(doc));
    }

    [Fact]
    public void ErrorLabelsMarkOnlyRulesTheSettingsFileDoesNotKnow()
    {
        var (doc, app) = RevitSession.Open();
        var known = RevitSession.AddWall(doc, 0);
        var unknown = RevitSession.AddWall(doc, 40);
        RevitSession.SaveObjectOption(doc, "A", known);
        RevitSession.SaveObjectOption(doc, "Z", unknown);
        app.ActiveUIDocument.Selection.SetElementIds(new[] { known.Id, unknown.Id });

        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, app.RunCommand(new AddErrorOptionLabels(), out _));

        // Only the wall under rule Z is labelled; the wall under A gets nothing.
        Assert.Equal(new[] { "Keep If Z" }, Labels(doc).Select(l => l.Text));
    }

    [Fact]
    public void TextLabelsFollowOnlyTheSelectedNotes()
    {
        var (doc, app) = RevitSession.Open();
        TextNote Note(double x)
        {
            var note = TextNote.Create(doc, doc.ActiveView.Id, new XYZ(x, 0, 0), "Garage", ElementId.InvalidElementId);
            note.BoundingBox = new BoundingBoxXYZ { Min = new XYZ(x, 0, 0), Max = new XYZ(x + 1, 1, 0) };
            var opt = new GarbeRen.Revit.Models.TextOpt(note);
            opt.Elems.Add(note);
            opt.Conditions[0].Rule = "A";
            opt.Conditions[0].Suffix = " (3-car)";
            OptionTools.SaveTextOptions(doc, opt);
            return note;
        }
        var picked = Note(0);
        Note(40);
        app.ActiveUIDocument.Selection.SetElementIds(new[] { picked.Id });

        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, app.RunCommand(new AddTextOptionLabels(), out _));

        // Labels start with "If ", which sets them apart from the notes themselves, whose text is
        // Garage. The unselected note gets no label.
        var label = Assert.Single(Labels(doc).Where(l => l.Text.StartsWith("If ")));
        Assert.StartsWith("If A Then\r\n", label.Text);
        // The two spaces come from "Suffix = " followed by the suffix's own leading space.
        Assert.EndsWith(" Suffix =  (3-car)", label.Text);
        Assert.Single(label.GetLeaders());
    }

    [Fact]
    public void RemoveRulesStripsEveryOptionFromTheSelection()
    {
        var (doc, app) = RevitSession.Open();
        var wall = RevitSession.AddWall(doc, 0);
        var other = RevitSession.AddWall(doc, 2);
        RevitSession.SaveObjectOption(doc, "A", wall, other);
        var opt = new GarbeRen.Revit.Models.TextOpt(wall);
        opt.Elems.Add(wall);
        opt.Conditions[0].Rule = "B";
        OptionTools.SaveTextOptions(doc, opt);
        app.ActiveUIDocument.Selection.SetElementIds(new[] { wall.Id });

        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, app.RunCommand(new RemoveRules(), out _));

        // The shared option survives with only the other wall: the selected wall is taken out of
        // it rather than the option being deleted.
        Assert.Equal(new[] { other.Id }, OptionTools.GetObjectOptions(doc).Select(o => o.Elem.Id));
        // The wall's text option no longer holds the B condition.
        Assert.False(OptionTools.GetTextOption(doc, wall).Conditions.Any(c => c.Rule == "B"));
    }

    [Fact]
    public void AScopeBoxArrowOneFootLongGetsItsArc()
    {
        var (doc, _) = RevitSession.Open();
        var cond = new GarbeRen.Revit.Models.ScopeBoxOpt().Conditions[0];
        cond.Rule = "A";
        cond.FromPlane1 = doc.AddElement(new ReferencePlane());
        cond.FromPlane2 = doc.AddElement(new ReferencePlane());
        cond.ToPlane1 = doc.AddElement(new ReferencePlane());
        cond.ToPlane2 = doc.AddElement(new ReferencePlane());
        cond.xyzFrom = new XYZ(0, 0, 0);
        cond.xyzTo = new XYZ(1, 0, 0);
        var box = new BoundingBoxXYZ { Min = new XYZ(-5, -5, 0), Max = new XYZ(5, 5, 0) };
        // Creating the arc and label changes the document, so a transaction is open around the
        // call.
        using var t = new Transaction(doc, "Add labels");
        t.Start();

        Assert.True(cond.TryCreateArcAndLabel(doc, doc.ActiveView, box, doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType), null, SchemaProvider.ScopeBoxOptionLabelSchema()));
        // An arrow only 1 long still produces exactly one detail arc.
        Assert.Single(new FilteredElementCollector(doc).OfClass(typeof(DetailArc)));
    }
}
