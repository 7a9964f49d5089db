/*
 * Round-trips each kind of authoring option through OptionTools, and linked-file rules through
 * SettingTools as well. Each test builds a fresh in-memory Document, fills an option and its
 * conditions as an editor would, saves it, then reads it back and asserts what survived. No state
 * is shared between tests. The asserts pin the normalising that a save applies: rules are trimmed,
 * a blank rule clears the option, a mirror with no plane is dropped, only conditions for the
 * option's own link file are kept, and a scope box is renamed after its rules.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using Xunit;

/// <summary>
/// Authoring options: what the Edit*Opt handlers and option windows save on an
/// element, read back through OptionTools as the option browser, the labels and the solve read it.
/// </summary>
public class OptionJobTests
{
    [Fact]
    public void ObjectOptionIsSavedOnEachElementAndListed()
    {
        var doc = new Document();
        var w1 = doc.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        var w2 = doc.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        // This third wall is not in opt.Elems, so the two-entry listing below shows that options
        // are written only on the listed elements.
        doc.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        var opt = new ObjectOpt { Elem = w1, Rule = " Lot1 " };
        opt.Elems.Add(w1);
        opt.Elems.Add(w2);

        OptionTools.SaveObjectOptions(doc, opt);

        var listed = OptionTools.GetObjectOptions(doc);
        // The listing holds one entry per element in Elems, here w1 and then w2.
        Assert.Equal(new[] { w1.Id, w2.Id }, listed.Select(o => o.Elem.Id));
        Assert.All(listed, o => Assert.Equal("Lot1", o.Rule));
        // Both walls carry the same rule, so they collapse to one distinct option.
        Assert.Single(OptionTools.GetDistinctObjectOptions(new List<Element> { w1, w2 }));

        // A blank rule clears the option.
        opt.Rule = "";
        // The same option object saved again with an empty rule removes what was saved on both
        // walls.
        OptionTools.SaveObjectOptions(doc, opt);
        Assert.Empty(OptionTools.GetObjectOptions(doc));
    }

    [Fact]
    public void PropertyOptionKeepsTheChosenParameterAndValue()
    {
        var doc = new Document();
        var wall = doc.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        var comments = wall.AddParameter("Comments", StorageType.String, "Stucco");
        var opt = new PropertyOpt(wall);
        opt.Elems.Add(wall);
        opt.PrepareForEdit(doc);
        var cond = opt.Conditions[0];
        cond.Rule = "Lot1";
        cond.SelProperty = opt.Properties.Single(p => p.Parameter.Id == comments.Id);
        cond.OptValue = "Brick";

        OptionTools.SavePropertyOptions(doc, opt);

        var read = OptionTools.GetPropertyOptions(doc).Single().Conditions.Single();
        Assert.Equal("Lot1", read.Rule);
        Assert.Equal(comments.Id, read.ParameterId);
        Assert.Equal("Brick", read.OptValue);
    }

    [Fact]
    public void PropertyOptionWhoseChosenElementWasDeletedStillLoadsForEdit()
    {
        var doc = new Document();
        var wall = doc.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        var brick = doc.AddElement(new Element { Name = "Brick" });
        // An ElementId-typed parameter, so the condition stores an element id rather than text.
        var finish = wall.AddParameter("Finish", StorageType.ElementId, brick.Id);
        var opt = new PropertyOpt(wall);
        opt.Elems.Add(wall);
        opt.PrepareForEdit(doc);
        var cond = opt.Conditions[0];
        cond.Rule = "Lot1";
        cond.SelProperty = opt.Properties.Single(p => p.Parameter.Id == finish.Id);
        cond.ElementId = brick.Id;
        OptionTools.SavePropertyOptions(doc, opt);
        // The element the condition points at is deleted after the save.
        doc.Delete(brick.Id);

        // The true argument takes the edit path. The condition must still load with the saved id
        // instead of failing or being dropped because its target is gone.
        var read = OptionTools.GetPropertyOption(doc, wall, true).Conditions.Single();

        Assert.Equal(brick.Id, read.ElementId);
    }

    [Fact]
    public void TextOptionKeepsItsConditions()
    {
        var doc = new Document();
        var view = doc.AddElement(new ViewPlan());
        var note = TextNote.Create(doc, view.Id, XYZ.Zero, "Garage", ElementId.InvalidElementId);
        var opt = new TextOpt(note);
        opt.Elems.Add(note);
        opt.Conditions[0].Rule = "Lot1 ";
        opt.Conditions[0].Prefix = "3-car ";
        opt.Conditions[0].ReplaceText = true;

        OptionTools.SaveTextOptions(doc, opt);

        var read = OptionTools.GetTextOptions(doc, null, view).Single().Conditions.Single();
        Assert.Equal("Lot1", read.Rule);
        Assert.Equal("3-car ", read.Prefix);
        Assert.True(read.ReplaceText);
    }

    [Fact]
    public void TransformOptionKeepsItsOffsetAndRotationAndDropsAMirrorWithoutPlane()
    {
        var doc = new Document();
        var wall = doc.AddElement(new Wall(), BuiltInCategory.OST_Walls);
        var opt = new TransformOpt(doc) { Elem = wall };
        opt.Elems.Add(wall);
        var cond = opt.Conditions[0];
        cond.Rule = "Lot1";
        cond.Translate = true;
        // 610 is stored as the user's input and read back unchanged.
        cond.X.UserInputTypeDouble = 610;
        var axis1 = doc.AddElement(new ReferencePlane());
        // The two planes differ: the first keeps the default normal and the second faces along X.
        var axis2 = doc.AddElement(new ReferencePlane { Normal = XYZ.BasisX });
        cond.Rotate = true;
        cond.RotatePlane1 = axis1;
        cond.RotatePlane2 = axis2;
        cond.RotateAngle = 90;
        cond.Mirror = true;

        OptionTools.SaveTransformOptions(doc, opt);

        var read = OptionTools.GetTransformOptions(doc).Single().Conditions.Single();
        Assert.True(read.Translate);
        Assert.Equal(610, read.X.UserInputTypeDouble);
        Assert.Equal(new[] { axis1, axis2 }, new[] { read.RotatePlane1, read.RotatePlane2 });
        Assert.Equal(90, read.RotateAngle, 9);
        Assert.False(read.Mirror);
    }

    [Fact]
    public void ScopeBoxOptionIsSavedAndTheBoxNamedAfterItsRules()
    {
        var doc = new Document();
        // The helper gives each box a VOLUME_OF_INTEREST_NAME parameter that matches its element
        // name.
        Element NewBox(string name)
        {
            var b = doc.AddElement(new Element { Name = name }, BuiltInCategory.OST_VolumeOfInterest);
            b.AddParameter("Name", StorageType.String, name, BuiltInParameter.VOLUME_OF_INTEREST_NAME);
            return b;
        }
        NewBox("lot1 or lot2");
        var box = NewBox("Scope Box 2");
        var opt = new ScopeBoxOpt { ScopeBox = box };
        opt.Conditions[0].Rule = "Lot1 ";
        opt.Conditions.Add(new ScopeBoxOptCond(opt, "Lot2"));
        // The error is passed by ref and stays empty when the save succeeds.
        string error = "";

        OptionTools.SaveScopeBoxOption(doc, opt, ref error);

        Assert.Equal("", error);
        Assert.Equal("Lot1 OR Lot2 (1)", box.Name);
        Assert.True(OptionTools.ProjectHasScopeBoxOptions(doc));
        // When read for edit, the conditions come back in their saved order with trimmed rules.
        Assert.Equal(new[] { "Lot1", "Lot2" }, OptionTools.GetScopeBoxOptionForEdit(doc, box).Conditions.Select(c => c.Rule));
    }

    [Fact]
    public void ScopeBoxSavedAgainKeepsTheNameOfItsRules()
    {
        var doc = new Document();
        var box = doc.AddElement(new Element { Name = "Scope Box 1" }, BuiltInCategory.OST_VolumeOfInterest);
        box.AddParameter("Name", StorageType.String, "Scope Box 1", BuiltInParameter.VOLUME_OF_INTEREST_NAME);
        var opt = new ScopeBoxOpt { ScopeBox = box };
        opt.Conditions[0].Rule = "Lot1";
        string error = "";

        OptionTools.SaveScopeBoxOption(doc, opt, ref error);
        // On the second save the box already has its own name, "Lot1". That must not count as a
        // clash, so no " (1)" is added.
        OptionTools.SaveScopeBoxOption(doc, opt, ref error);

        Assert.Equal("", error);
        Assert.Equal("Lot1", box.Name);
    }

    [Fact]
    public void LinkedFileOptionKeepsOnlyTheConditionsOfItsFile()
    {
        var doc = new Document();
        var link = doc.AddElement(new RevitLinkType { Name = "Garage.rvt" }, BuiltInCategory.OST_RvtLinks);
        var opt = new LinkedFileOpt(link);
        opt.Elems.Add(link);
        opt.Conditions[0].Rule = "Lot1";
        opt.Conditions[0].CurrentFilePath = @"C:\Links\Garage.rvt";
        opt.Conditions[0].NewFilePath = @"C:\Links\Garage3.rvt";
        opt.Conditions.Add(new LinkedFileOptCond(opt, "Lot2") { CurrentFilePath = @"C:\Links\Porch.rvt", NewFilePath = @"C:\Links\Porch2.rvt" });

        OptionTools.SaveLinkedFileOptions(doc, opt);

        var read = OptionTools.GetLinkedFileOptions(doc).Single().Conditions.Single();
        Assert.Equal(@"C:\Links\Garage3.rvt", read.NewFilePath);
    }

    [Fact]
    public void LinkedFileRulesOfTheDialogAreKeptOnTheLinkAndRemovedOneByOne()
    {
        var doc = new Document();
        var link = doc.AddElement(new RevitLinkType { Name = "Garage.rvt" }, BuiltInCategory.OST_RvtLinks);
        // Each rule shares the same link and original path and differs only in its rule and new
        // file.
        LinkedFile Rule(string rule, string file) =>
            new LinkedFile(link) { Rules = rule, OriginalFilePath = @"C:\Links\Garage.rvt", NewFilePath = file };

        SettingTools.SaveRevitLinkedFiles(doc, new List<LinkedFile> { Rule("A", @"C:\Links\Garage3.rvt"), Rule("B", @"C:\Links\Garage4.rvt") });

        Assert.Equal(new[] { "A", "B" }, SettingTools.GetRevitLinkedFiles(doc).Select(f => f.Rules));
        // Rules saved through SettingTools show up as conditions of the link's option, so both
        // APIs read one store.
        Assert.Equal(2, OptionTools.GetLinkedFileOption(doc, link).Conditions.Count);

        // Deletion matches a freshly built LinkedFile with equal values, not the saved instance,
        // and removes only rule A.
        SettingTools.DeleteRevitLinkedFiles(doc, Rule("A", @"C:\Links\Garage3.rvt"));
        Assert.Equal(new[] { "B" }, SettingTools.GetRevitLinkedFiles(doc).Select(f => f.Rules));
        SettingTools.DeleteRevitLinkedFiles(doc, Rule("B", @"C:\Links\Garage4.rvt"));
        Assert.Empty(SettingTools.GetRevitLinkedFiles(doc));
    }

    [Fact]
    public void WorksetAndGlobalParameterRulesAreKeptForTheProject()
    {
        var doc = new Document();
        // The test relies on a new document having at least one workset.
        var worksets = ProjectTools.GetWorksets(doc);
        worksets[0].Rule = "Lot1";
        string error = "";
        OptionTools.SaveWorksetOptions(doc, worksets, ref error);
        Assert.Equal("Lot1", ProjectTools.GetWorksets(doc)[0].Rule);

        var gp = GlobalParameter.Create(doc, "Plate", SpecTypeId.Length);
        GlobalParameter.Create(doc, "Unused", SpecTypeId.Length);
        var opt = new GlobalParameterOpt(gp);
        opt.Conditions.Add(new GlobalParameterOptCond(opt, "Lot1") { OptValue = "9" });
        OptionTools.SaveGlobalParameterOption(doc, opt);

        var read = OptionTools.GetGlobalParameterOptions(doc).Single();
        Assert.Equal(gp.Id, read.Elem.Id);
        Assert.Equal("9", read.Conditions.Single().OptValue);
    }
}
