/*
 * Tests drive link management against a SolveFixture document. The Link helper creates Revit link
 * types for files in the fixture folder. Each test activates the document, runs a command, the
 * Link Manager window's commands or a link-option handler, and then checks link statuses or dialog
 * state. The Unload and Reload commands act on the rows placed in the window's grid selections, so
 * each test fills a selection before it calls Execute.
 */
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Commands;
using LinkManager = GarbeRen.Revit.Views.LinkManager;
using LinkedFileOptionDialog = GarbeRen.Revit.Views.LinkedFileOptionDialog;
using Xunit;

/// <summary>
/// Link management: Reload Project File Links, and the Link Manager window's unload and
/// reload tools as its buttons run them.
/// </summary>
public class LinkJobTests
{
    /// <summary>
    /// When fileThere is false, the path is only named and no file is written, so any later reload
    /// of that link cannot find it. The new link's id is looked up again to return the typed
    /// element.
    /// </summary>
    private static RevitLinkType Link(SolveFixture f, string name, bool fileThere = true)
    {
        string file = Path.Combine(f.Dir, name);
        if (fileThere) File.WriteAllText(file, "");
        var id = RevitLinkType.Create(f.Doc, ModelPathUtils.ConvertUserVisiblePathToModelPath(file), new RevitLinkOptions(true)).ElementId;
        return (RevitLinkType)f.Doc.GetElement(id);
    }

    [Fact]
    public void ReloadProjectFileLinksReloadsOnlyLoadedTopLevelLinks()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        // None of the files is there any more: a link that is reloaded is then not found.
        var loaded = Link(f, "Garage.rvt", false);
        var unloaded = Link(f, "Pool.rvt", false);
        // The link is unloaded before the command runs, so a status that stays Unloaded shows that
        // the command skipped it.
        unloaded.Unload(null);
        var nested = Link(f, "Deck.rvt", false);
        // Flagged as nested, this link must keep its Loaded status even though its file is
        // missing, because the command reloads only top-level links.
        nested.IsNestedLink = true;

        Assert.Equal(Result.Succeeded, f.UiApp.RunCommand(new ReloadProjectFileLinks(), out _));

        // A reloaded link whose file is missing ends up NotFound, which is how the test tells that
        // this link was the one reloaded.
        Assert.Equal(LinkedFileStatus.NotFound, loaded.GetLinkedFileStatus());
        Assert.Equal(LinkedFileStatus.Unloaded, unloaded.GetLinkedFileStatus());
        Assert.Equal(LinkedFileStatus.Loaded, nested.GetLinkedFileStatus());
    }

    [Fact]
    public void LinkManagerUnloadsAndReloadsTheSelectedRevitLinks()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        var garage = Link(f, "Garage.rvt");
        var pool = Link(f, "Pool.rvt");
        Link(f, "Deck.rvt").IsNestedLink = true;
        // The window is built after the links exist, so its lists are read from them; the nested
        // Deck link is left out of RevitLinks.
        var window = new LinkManager(f.Doc, f.UiApp);
        // No one is signed in, and the user line says so.
        Assert.Equal(GarbeRen.Revit.APSTools.NotAvailableContent, window.APSUserInformation);
        // Nested links are left to their host.
        Assert.Equal(new[] { "Garage.rvt", "Pool.rvt" }, window.RevitLinks.Select(l => l.LinkName));

        // RevitLinks[0] is Garage, per the order asserted above, so only Garage is selected for
        // unloading.
        window.dgRevitLinks.SelectedItems.Add(window.RevitLinks[0]);
        window.UnloadLinksCommand.Execute(null);

        Assert.Equal(LinkedFileStatus.Unloaded, garage.GetLinkedFileStatus());
        Assert.Equal(LinkedFileStatus.Loaded, pool.GetLinkedFileStatus());
        // The row's own Status is updated along with the link type.
        Assert.Equal(LinkedFileStatus.Unloaded, window.RevitLinks[0].Status);

        // Clearing first leaves Garage as the only row in the selection the Reload command reads.
        window.dgRevitLinks.SelectedItems.Clear();
        window.dgRevitLinks.SelectedItems.Add(window.RevitLinks[0]);
        window.ReloadLinksCommand.Execute(null);

        Assert.Equal(LinkedFileStatus.Loaded, garage.GetLinkedFileStatus());
    }

    [Fact]
    public void LinkManagerUnloadsTheSelectedCadLinks()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        string file = Path.Combine(f.Dir, "Site.dwg");
        File.WriteAllText(file, "");
        f.Doc.Link(file, new DWGImportOptions(), f.Plan, out _);
        var window = new LinkManager(f.Doc, f.UiApp);
        var site = Assert.Single(window.CADLinks).CADLinkType;

        // With the tab index at 1, the command unloads from the CAD grid's selection rather than
        // the Revit one.
        window.tcLinks.SelectedIndex = 1;
        window.dgCADLinks.SelectedItems.Add(window.CADLinks[0]);
        window.UnloadLinksCommand.Execute(null);

        Assert.Equal(LinkedFileStatus.Unloaded, site.GetExternalFileReference().GetLinkedFileStatus());
    }

    [Fact]
    public void AddingALinkedFileOptionToALinkWhoseNameMatchesNoLinkTypeTakesTheAddPath()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        var link = RevitLinkInstance.Create(f.Doc, Link(f, "Garage.rvt").Id);
        // The instance name "Garage" matches no link type name ("Garage.rvt"), which is the case
        // that sends the handler down its add path.
        link.Name = "Garage";
        var dialog = new LinkedFileOptionDialog(f.Doc) { revitLinkedFilePath = "Garage.rvt" };
        // The queued pick answers the element selection the handler makes while it runs.
        f.UiApp.QueuePicks(link);

        new GarbeRen.Revit.EditLinkedFiledOptHandler { request = GarbeRen.Revit.EditLinkedFileOptRequest.AddRevitLink, vLinkedFileOptionDialog = dialog }.Execute(f.UiApp);

        // The add path sets the dialog up for the picked link before it opens the add window.
        Assert.Equal("Garage.rvt", dialog.revitLinkedFilePathName);
    }
}
