/*
 * Tests open a session with RevitSession.Open, save options of several kinds on walls, text, link
 * types or worksets, and point a browser window's lspecFile at the document's settings XML. A
 * handler then runs with a Refresh request and fills the window's OptionTools or
 * BatchPropertyOptions, which the asserts read. Each tool's error flags come from checking its
 * rule against that settings file and its target against each element. The same handler object is
 * reused across steps, with the window's search text or the handler's request changed between
 * runs.
 */
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Xunit;

/// <summary>
/// The option browser and the batch option browser: their handlers run as Revit runs
/// them after the window raises its event, with the window holding what they read and fill.
/// </summary>
public class OptionBrowserTests
{
    [Fact]
    public void BrowserListsEachOptionOnceWithItsElementsAndRemovesATool()
    {
        var (doc, app) = RevitSession.Open();
        var w1 = RevitSession.AddWall(doc, 0);
        var w2 = RevitSession.AddWall(doc, 1);
        var w3 = RevitSession.AddWall(doc, 2);
        // Option A is saved on two walls and option Z on one. Only A is an option of the settings
        // file.
        RevitSession.SaveObjectOption(doc, "A", w1, w2);
        RevitSession.SaveObjectOption(doc, "Z", w3);
        // The rules read from this settings file decide whether a tool's condition counts as
        // valid.
        var browser = new OptionBrowser { lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc) };
        var handler = new OptionBrowserHandler { request = OptionBrowserRequest.Refresh, vOptionBrowser = browser };

        handler.Execute(app);

        Assert.Equal("Project: House", browser.SearchScope);
        // Both walls saved under A are grouped into a single tool, so Single succeeds.
        var a = browser.OptionTools.Single(t => t.Condition == "A");
        Assert.Equal(OptionToolType.ObjectOption, a.Type);
        Assert.Equal(new[] { w1, w2 }, a.Elems);
        Assert.False(a.HasErrors);
        // Z is no option of the settings file.
        Assert.True(browser.OptionTools.Single(t => t.Condition == "Z").HasErrors);

        // The search text keeps only the tools whose condition holds it.
        browser.ConditionContains = "z";
        handler.Execute(app);
        Assert.Equal(new[] { "Z" }, browser.OptionTools.Select(t => t.Condition));

        // What the handler does once the user confirms removing a tool.
        browser.ConditionContains = "";
        // Removing a tool changes entity data on its elements, so it runs inside a transaction
        // just as the handler does.
        using (var t = new Transaction(doc, "Remove Entity"))
        {
            t.Start();
            new OptionBrowserService(browser, doc, app, app.ActiveUIDocument, browser.lspecFile).RemoveOptionToolEntities(a, a.Elems.ToList());
            t.Commit();
        }
        handler.Execute(app);
        Assert.Equal(new[] { "Z" }, browser.OptionTools.Select(t => t.Condition));
    }

    [Fact]
    public void BrowserDescribesEachKindOfOption()
    {
        var (doc, app) = RevitSession.Open();
        var note = TextNote.Create(doc, doc.ActiveView.Id, XYZ.Zero, "Garage", ElementId.InvalidElementId);
        var text = new TextOpt(note);
        text.Elems.Add(note);
        text.Conditions[0].Rule = "A";
        text.Conditions[0].Prefix = "EX-";
        // The saved condition is read back in the form IF rule THEN PREFIX = value, as asserted
        // below.
        OptionTools.SaveTextOptions(doc, text);
        var wall = RevitSession.AddWall(doc, 0);
        var move = new TransformOpt(doc) { Elem = wall };
        move.Elems.Add(wall);
        move.Conditions[0].Rule = "B";
        move.Conditions[0].Translate = true;
        move.Conditions[0].Copy = true;
        // Only X is set, so the description below reads TRANSLATE 610, 0, 0.
        move.Conditions[0].X.UserInputTypeDouble = 610;
        OptionTools.SaveTransformOptions(doc, move);
        var link = doc.AddElement(new RevitLinkType { Name = "Garage.rvt" }, BuiltInCategory.OST_RvtLinks);
        var load = new LinkedFileOpt(link);
        load.Elems.Add(link);
        load.Conditions[0].Rule = "Z";
        // The browser describes the link by its new path. Rule Z is not in the settings file, so
        // the text gains an invalid-rule mark and the link is listed among its error elements.
        load.Conditions[0].CurrentFilePath = @"C:\Links\Garage.rvt";
        load.Conditions[0].NewFilePath = @"C:\Links\Garage3.rvt";
        OptionTools.SaveLinkedFileOptions(doc, load);
        var worksets = ProjectTools.GetWorksets(doc);
        worksets[0].Rule = "A";
        string error = "";
        OptionTools.SaveWorksetOptions(doc, worksets, ref error);
        // Moving the wall into the workset that carries rule A makes it an element of the workset
        // tool.
        wall.WorksetId = worksets[0].Workset.Id;
        var browser = new OptionBrowser { lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc) };

        new OptionBrowserHandler { request = OptionBrowserRequest.Refresh, vOptionBrowser = browser }.Execute(app);

        // ToDictionary throws on a repeated type, so this line also checks that each kind appears
        // once; the count check below then rules out extra tools.
        var tools = browser.OptionTools.ToDictionary(t => t.Type);
        Assert.Equal("IF A THEN PREFIX = EX-", tools[OptionToolType.TextOption].Condition);
        // Each option flag set on the condition gives its own IF line, and the lines are joined
        // with a CRLF.
        Assert.Equal("IF B THEN TRANSLATE 610, 0, 0\r\nIF B THEN COPY", tools[OptionToolType.TransformOption].Condition);
        Assert.Equal(@"IF Z LOAD C:\Links\Garage3.rvt**INVALID RULE**", tools[OptionToolType.LinkedFileOption].Condition);
        Assert.Equal(new[] { link }, tools[OptionToolType.LinkedFileOption].ErrorElems);
        Assert.Equal("KEEP 'Workset1' IF A", tools[OptionToolType.WorksetOption].Condition);
        Assert.Equal(new[] { wall }, tools[OptionToolType.WorksetOption].Elems);
        Assert.Equal(4, tools.Count);
    }

    [Fact]
    public void PropertyToolNamesItsTargetAndFlagsTheElementsWithoutIt()
    {
        var (doc, app) = RevitSession.Open();
        // The third argument gives the wall a Comments value. A wall made without it has no
        // Comments parameter, which the later tests rely on.
        var wall = RevitSession.AddWall(doc, 0, "Stucco");
        var bare = RevitSession.AddWall(doc, 2);
        var opt = new PropertyOpt(wall);
        opt.Elems.Add(wall);
        // PrepareForEdit fills Properties, which must happen before a property can be chosen for
        // the condition.
        opt.PrepareForEdit(doc);
        opt.Conditions[0].Rule = "A";
        opt.Conditions[0].SelProperty = opt.Properties.Single(p => p.Parameter.Definition.Name == "Comments");
        opt.Conditions[0].OptValue = "Brick";
        // The option is also kept on a wall that has no such parameter.
        opt.Elems.Add(bare);
        OptionTools.SavePropertyOptions(doc, opt);
        var browser = new OptionBrowser { lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc) };

        new OptionBrowserHandler { request = OptionBrowserRequest.Refresh, vOptionBrowser = browser }.Execute(app);

        var tool = browser.OptionTools.Single();
        Assert.Equal(OptionToolType.PropertyOption, tool.Type);
        // The missing-target mark is appended to the condition text, and only the wall without
        // Comments is listed in ErrorElems.
        Assert.Equal("IF A THEN Comments = Brick**MISSING TARGET PROPERTY**", tool.Condition);
        Assert.True(tool.HasErrors);
        Assert.Equal(new[] { bare }, tool.ErrorElems);
    }

    [Fact]
    public void ALinkRowStandsForItsPlacedInstances()
    {
        var (doc, app) = RevitSession.Open();
        var type = doc.AddElement(new RevitLinkType { Name = "Garage.rvt" }, BuiltInCategory.OST_RvtLinks);
        var i1 = RevitLinkInstance.Create(doc, type.Id);
        var i2 = RevitLinkInstance.Create(doc, type.Id);
        var service = new OptionBrowserService(new OptionBrowser(), doc, app, app.ActiveUIDocument, "");

        // Both instances of the type come back, in creation order.
        Assert.Equal(new[] { i1.Id, i2.Id }, (System.Collections.Generic.List<ElementId>)service.GetLinkedElementIds(type));
    }

    [Fact]
    public void BatchOptionIsAddedListedWithTheElementsItsFilterPassesAndDeleted()
    {
        var (doc, app) = RevitSession.Open();
        var stucco = RevitSession.AddWall(doc, 0, "Stucco");
        RevitSession.AddWall(doc, 2, "Brick");
        // The id is set here so that the listed option can be matched back to this one after the
        // refresh.
        var bpo = new BatchPropertyOpt { Id = System.Guid.NewGuid(), Name = "Siding", PropertyOpt = new PropertyOpt(stucco) };
        bpo.PropertyOpt.PrepareForEdit(doc);
        var comments = bpo.PropertyOpt.Properties.Single(p => p.Parameter.Definition.Name == "Comments");
        var cond = bpo.PropertyOpt.Conditions[0];
        cond.Rule = "B";
        cond.SelProperty = comments;
        cond.OptValue = "Siding";
        var filter = new BatchPropertyOptFilter(bpo);
        // The filter value "stucco" matches the wall's "Stucco", so the filter's equality ignores
        // case. The Brick wall fails the filter.
        filter.Conditions.Add(new BatchPropertyOptFilterCond(filter) { SelProperty = comments, IsEqual = true, OptValue = "stucco" });
        bpo.Filters.Add(filter);
        // What the handler does when the option dialog is closed with OK.
        using (var t = new Transaction(doc, "Add Property Option"))
        {
            t.Start();
            // Adding the batch option writes to the document, so it runs inside a transaction, as
            // the handler's OK path does.
            OptionTools.AddBatchPropertyOption(doc, bpo);
            t.Commit();
        }
        var browser = new BatchOptionBrowser { lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc) };
        var handler = new BatchOptionBrowserHandler { request = BatchOptionBrowserRequest.Refresh, vBatchOptionBrowser = browser };

        handler.Execute(app);

        var listed = browser.BatchPropertyOptions.Single();
        Assert.Equal(bpo.Id, listed.Id);
        // Only the Stucco wall passes the filter, so it is the one affected element.
        Assert.Equal(new[] { stucco }, listed.AffectedElems);
        Assert.Equal("Siding", listed.PropertyOpt.Conditions.Single().OptValue);
        Assert.False(listed.HasErrors);

        // Delete acts on the selected option, so the selection is set before the handler's request
        // is switched and the handler runs again.
        browser.SelBatchPropertyOption = listed;
        handler.request = BatchOptionBrowserRequest.DeletePropertyOption;
        handler.Execute(app);
        Assert.Empty(browser.BatchPropertyOptions);
    }

    [Fact]
    public void BatchFilterSkipsAnElementThatLacksTheFilterParameter()
    {
        var (doc, _) = RevitSession.Open();
        var stucco = RevitSession.AddWall(doc, 0, "Stucco");
        RevitSession.AddWall(doc, 2);
        // CategoryId gives the category whose elements GetAffectedElements scans.
        var bpo = new BatchPropertyOpt { Name = "Siding", PropertyOpt = new PropertyOpt(stucco), CategoryId = stucco.Category.Id };
        bpo.PropertyOpt.PrepareForEdit(doc);
        var comments = bpo.PropertyOpt.Properties.Single(p => p.Parameter.Definition.Name == "Comments");
        var filter = new BatchPropertyOptFilter(bpo);
        filter.Conditions.Add(new BatchPropertyOptFilterCond(filter) { SelProperty = comments, IsEqual = true, OptValue = "stucco" });
        bpo.Filters.Add(filter);

        // The wall without a Comments parameter is skipped rather than failing the scan, leaving
        // only the Stucco wall.
        bpo.GetAffectedElements(doc);

        Assert.Equal(new[] { stucco }, bpo.AffectedElems);
    }
}
