using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Utilities;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.EntityDao;
using GarbeRen.Revit;
using GarbeRen.Revit.Views;
using Xunit;

/// <summary>
/// Maintaining option groups and sets: the Options Palette's requests as its handler runs
/// them, with the palette holding what the handler fills.
/// </summary>
public class OptionPanelTests
{
    private static (SolveFixture f, EditOptionsPanel panel) Palette()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        return (f, new EditOptionsPanel());
    }

    [Fact]
    public void PaletteLoadsTheSettingsFileAndTheSavedCodeRule()
    {
        var (f, panel) = Palette();
        GarbeRenXml.AddOptSet(f.Spec, new OptSet("S1", "Brick house") { OptSels = { new OptSel("A") } });
        // An option file linked to the settings file brings its own group.
        var link = GarbeRenXml.CreateNewOptionLinkFile(Path.Combine(f.Dir, "Shared options.xml"));
        var roof = new OptGroup("2", "Roof", "", false, false) { Code = "RF" };
        GarbeRenXml.AddOptGroup(link.FilePath, roof);
        GarbeRenXml.AddOptSel(link.FilePath, new OptSel("M", "Metal", "", "M", false, roof));
        GarbeRenXml.AddOptionLink(f.Spec, GarbeRenXml.GetOptionLink(f.Spec, link.FilePath));

        // Bulk option sets last chose codes by option number: the palette saves the choice in the model.
        new EditOptionPanelHandler { dpEditOptions = panel, request = EditOptionsPanelRequest.SaveAutoGenerateCode, InitAutoGenerateCode = EnumAutoGenerateCode.OptionNumber }.Execute(f.UiApp);
        // The palette opens again on the project.
        var handler = new EditOptionPanelHandler { dpEditOptions = panel, request = EditOptionsPanelRequest.RefreshMainPage };
        panel.WaitingForRevit = true;
        handler.Execute(f.UiApp);

        Assert.Equal(EnumAutoGenerateCode.OptionNumber, handler.InitAutoGenerateCode);
        Assert.Equal(new[] { "Exterior", "Roof" }, panel.OptGroups.Select(g => g.Name));
        Assert.True(panel.OptGroups[1].IsLinked);
        Assert.Equal("S1", Assert.Single(panel.OptSets).Code);
        Assert.False(panel.WaitingForRevit);
    }

    [Fact]
    public void RenamingAnOptionSetCarriesItsSolvedFilesViewsAndLinks()
    {
        var (f, panel) = Palette();
        string solved = Path.Combine(f.Dir, GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory);
        string oldFile = Path.Combine(Directory.CreateDirectory(Path.Combine(solved, "A1")).FullName, "House-A1.rvt");
        File.WriteAllText(oldFile, "");
        Directory.CreateDirectory(Path.Combine(solved, "M-A1"));
        T Tagged<T>(T e, string code) where T : Element
        {
            var ent = EntityDaoFactory.CreateFromSchema(SchemaProvider.MasterSetDataSchema());
            ent.Set("OptionSetCode", code);
            using (var t = new Transaction(f.Doc, "tag")) { t.Start(); ElementDaoFactory.Create(e).SetEntity(ent); t.Commit(); }
            return e;
        }
        var plan = Tagged(ViewPlan.Create(f.Doc, ElementId.InvalidElementId, ElementId.InvalidElementId), "a1");
        plan.Name = "Level 1 - A1";
        var other = Tagged(ViewPlan.Create(f.Doc, ElementId.InvalidElementId, ElementId.InvalidElementId), "C1");
        other.Name = "Level 1 - C1";
        var exported = f.Doc.AddElement(new ViewSheet(), BuiltInCategory.OST_Sheets);
        var export = EntityDaoFactory.CreateFromSchema(SchemaProvider.ExportViewOptionSetsSchema());
        export.Set<IList<string>>("OptionSets", new List<string> { "A1", "C1" });
        using (var t = new Transaction(f.Doc, "export")) { t.Start(); ElementDaoFactory.Create(exported).SetEntity(export); t.Commit(); }
        var linkId = RevitLinkType.Create(f.Doc, ModelPathUtils.ConvertUserVisiblePathToModelPath(oldFile), new RevitLinkOptions(false)).ElementId;
        var link = Tagged((RevitLinkType)f.Doc.GetElement(linkId), "A1");

        new EditOptionPanelHandler { dpEditOptions = panel, request = EditOptionsPanelRequest.RenameOptionSet, OldOptSet = new OptSet("A1", "Plan A"), NewOptSet = new OptSet("B1", "Plan A") }.Execute(f.UiApp);

        // The solved set's folders (and its mirror) and the files named for it.
        string newFile = Path.Combine(solved, "B1", "House-B1.rvt");
        Assert.True(File.Exists(newFile));
        Assert.True(Directory.Exists(Path.Combine(solved, "M-B1")));
        Assert.False(Directory.Exists(Path.Combine(solved, "A1")));
        // Its views (code matched without regard to case), and the views that export for it.
        Assert.Equal("Level 1 - B1", plan.Name);
        Assert.Equal("B1", ElementDaoFactory.Create(plan).GetEntity(SchemaProvider.MasterSetDataSchema()).Get<string>("OptionSetCode"));
        Assert.Equal("Level 1 - C1", other.Name);
        Assert.Equal(new[] { "B1", "C1" }, ElementDaoFactory.Create(exported).GetEntity(SchemaProvider.ExportViewOptionSetsSchema()).Get<IList<string>>("OptionSets"));
        // Its Revit link: tagged, named and loaded from the renamed file.
        Assert.Equal("House-B1.rvt", link.Name);
        Assert.Equal(newFile, ModelPathUtils.ConvertModelPathToUserVisiblePath(link.GetExternalFileReference().GetAbsolutePath()));
        Assert.Equal(LinkedFileStatus.Loaded, link.GetLinkedFileStatus());

        // A code that is also in the solved sets folder's name changes only in the set's own folder and file.
        string sFile = Path.Combine(Directory.CreateDirectory(Path.Combine(solved, "S")).FullName, "House-S.rvt");
        File.WriteAllText(sFile, "");
        var sLink = Tagged((RevitLinkType)f.Doc.GetElement(RevitLinkType.Create(f.Doc, ModelPathUtils.ConvertUserVisiblePathToModelPath(sFile), new RevitLinkOptions(false)).ElementId), "S");
        new EditOptionPanelHandler { dpEditOptions = panel, request = EditOptionsPanelRequest.RenameOptionSet, OldOptSet = new OptSet("S", "Plan S"), NewOptSet = new OptSet("T", "Plan S") }.Execute(f.UiApp);
        Assert.Equal(Path.Combine(solved, "T", "House-T.rvt"), ModelPathUtils.ConvertModelPathToUserVisiblePath(sLink.GetExternalFileReference().GetAbsolutePath()));
    }

    [Fact]
    public void PipelineSyncNeedsTheProjectLinkedToAPipelineHouse()
    {
        var (f, panel) = Palette();
        // What Pipeline Connect writes when the project is linked to a lot, not a house.
        var asset = new Autodesk.Revit.DB.ExtensibleStorage.Entity(PCON.Revit.MySchemas.PipelineAssetSchema());
        asset.Set("PipelineAssetID", new ElementId(42L));
        asset.Set("PipelineAssetType", "Lot");
        f.Doc.ProjectInformation.SetEntity(asset);
        panel.WaitingForRevit = true;

        var shown = ShownMessages.During(() => new EditOptionPanelHandler { dpEditOptions = panel, request = EditOptionsPanelRequest.SyncPipelineOpts }.Execute(f.UiApp));

        Assert.StartsWith("Project must be linked to a Pipeline House Asset", shown[0]);
        Assert.False(panel.WaitingForRevit);
    }
}
