/*
 * Tests tag views with master-set entities that hold an option set code and build a SOLVED SETS
 * folder under the fixture directory. They then check what MasterSetTools lists and deletes. They
 * also open the MasterSetSettings window, change its selections, save them and read them back
 * through SettingTools project settings.
 */
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.EntityDao;
using GarbeRen.Revit;
using Xunit;

/// <summary>
/// The master set: the solved-set views and files that Purge Master Set lists and removes.
/// </summary>
public class MasterSetTests
{
    [Fact]
    public void PurgeListsOnlySolvedSetViewsAndFilesNothingUses()
    {
        var f = new SolveFixture();
        // Builds an entity from the master-set schema, sets its code and stores it on the view
        // inside a transaction, since Revit changes entity storage only within one. It returns the
        // view so each creation line stays one call.
        View Tagged(View v, string code)
        {
            var ent = EntityDaoFactory.CreateFromSchema(SchemaProvider.MasterSetDataSchema());
            ent.Set("OptionSetCode", code);
            using (var t = new Transaction(f.Doc, "tag")) { t.Start(); ElementDaoFactory.Create(v).SetEntity(ent); t.Commit(); }
            return v;
        }
        var placed = Tagged(ViewPlan.Create(f.Doc, ElementId.InvalidElementId, ElementId.InvalidElementId), "A1");
        // Placing this view on a sheet through a viewport keeps it out of the purge list, even
        // though it carries the code A1.
        Viewport.Create(f.Doc, ViewSheet.Create(f.Doc, ElementId.InvalidElementId).Id, placed.Id, XYZ.Zero);
        var plan = Tagged(ViewPlan.Create(f.Doc, ElementId.InvalidElementId, ElementId.InvalidElementId), "A1");
        // The lower-case code "a1" still lands in set A1, because codes match in any case.
        var section = Tagged(f.Doc.AddElement(new ViewSection { ViewType = ViewType.Section, Name = "S" }, BuiltInCategory.OST_Views), "a1");

        string sets = Path.Combine(f.Dir, "SOLVED SETS");
        // C3 holds only an empty subfolder, so it counts as an empty set folder and is removed at
        // the end.
        Directory.CreateDirectory(Path.Combine(sets, "C3", "empty"));
        string a1 = Directory.CreateDirectory(Path.Combine(sets, "A1")).FullName;
        // House.0001.rvt follows Revit's backup naming and is never listed. Linked.dwg is linked
        // below, so it drops out as a file in use.
        foreach (var name in new[] { "Plan.dwg", "Linked.dwg", "House.rvt", "House.0001.rvt" })
            File.WriteAllText(Path.Combine(a1, name), "");
        f.Doc.Link(Path.Combine(a1, "Linked.dwg"), new DWGImportOptions(), f.Plan, out _);

        // Views on no sheet, by option set code (any case) and view type.
        var set = Assert.Single(MasterSetTools.GetSolvedSetViews(f.Doc, true));
        // Groups are named by view type; the placed plan is excluded, so the FloorPlan group holds
        // just one view.
        Assert.Equal(new[] { "FloorPlan", "Section" }, set.ViewGroups.Select(g => g.Name));
        Assert.Equal(plan.Id, Assert.Single(set.ViewGroups[0].Views).View.Id);
        // Files no link points at; Revit backups are never listed; empty set folders go.
        var folder = Assert.Single(MasterSetTools.GetSolvedSetFolders(f.Doc, true, true, true));
        // Names are listed without extensions; both remaining files are unused and not backups.
        Assert.Equal(new[] { "House", "Plan" }, folder.Files.Select(x => x.Name));
        MasterSetTools.DeleteEmptySolvedSetFolders(f.Doc);
        Assert.False(Directory.Exists(Path.Combine(sets, "C3")));
    }

    [Fact]
    public void MasterSetSettingsKeepTheChosenViewTemplateAndScopeBox()
    {
        var f = new SolveFixture();
        var template = f.Doc.AddElement(new ViewPlan { Name = "Set Plan", IsTemplate = true });
        var box = f.ScopeBox(0, 0, 10, 10, "A").ScopeBox;
        // As Master Set Settings opens the window, and saves it on OK.
        var v = new GarbeRen.Revit.Views.MasterSetSettings(f.Doc);
        // RefreshViewSettings fills the template and scope box lists the test picks from, so it
        // must run before any selection.
        v.RefreshViewSettings();
        // No template has been saved yet, so the selected entry holds no view.
        Assert.Null(v.SelViewTemplate.View);
        v.SelViewTemplate = v.ViewTemplates.Single(t => t.ViewId == template.Id.Value);
        v.SelScopeBoxTemplate = v.ScopeBoxTemplates.Single(b => b.ElementId == box.Id.Value);
        v.SaveViewSettings(true);

        Assert.Equal(template.Id.Value, SettingTools.GetElemIdProjectSetting(f.Doc, SchemaProvider.OptionSetViewTemplateSchema()).Value);
        var reopened = new GarbeRen.Revit.Views.MasterSetSettings(f.Doc);
        reopened.RefreshViewSettings();
        // Reopening resolves the saved ids back to the very same element objects in the document.
        Assert.Same(template, reopened.SelViewTemplate.View);
        Assert.Same(box, reopened.SelScopeBoxTemplate.Element);
    }

    [Fact]
    public void ApplyInMasterSetSettingsSavesATickedExportViewAndTurnsOffAgain()
    {
        var f = new SolveFixture();
        f.Doc.AddElement(new ViewPlan { Name = "Set Plan", IsTemplate = true });
        var v = new GarbeRen.Revit.Views.MasterSetSettings(f.Doc);
        v.RefreshViewSettings();
        // Apply stays disabled until something in the working tree differs from what is saved.
        Assert.False(v.ApplyViewSettingChangesCommand.CanExecute(null));

        // The user ticks the plan in the export tree: only the working tree changes.
        v.ExportViewGroups.SelectMany(g => g.Views).Single(m => m.View == f.Plan).IsChecked = true;
        Assert.True(v.ApplyViewSettingChangesCommand.CanExecute(null));
        v.ApplyViewSettingChangesCommand.Execute(null);

        // Executing Apply wrote the ticked plan to the saved export views.
        Assert.Same(f.Plan, Assert.Single(SettingTools.GetExportViews(f.Doc, false)).View);
        // Once the save is done, the working tree matches the stored state again, so Apply turns
        // off.
        Assert.False(v.ApplyViewSettingChangesCommand.CanExecute(null));
        // These counts show that Apply reread the lists without adding the same entries twice.
        Assert.Equal(2, v.ViewTemplates.Count);
        Assert.Single(v.ScopeBoxTemplates);
    }

    [Fact]
    public void MasterSetExportSettingsKeepTheDwgSetupTemplateAndScopeBox()
    {
        var f = new SolveFixture();
        var template = f.Doc.AddElement(new ViewPlan { Name = "Set Plan", IsTemplate = true });
        var box = f.ScopeBox(0, 0, 10, 10, "A").ScopeBox;
        var setup = ExportDWGSettings.Create(f.Doc, "Set DWG");
        var v = new GarbeRen.Revit.Views.MasterSetSettings(f.Doc);
        v.RefreshViewSettings();
        v.SelViewTemplate = v.ViewTemplates.Single(t => t.ViewId == template.Id.Value);
        v.SelScopeBoxTemplate = v.ScopeBoxTemplates.Single(b => b.ElementId == box.Id.Value);
        // SaveExportSheetSettings also stores the template and scope box ids, as the next two
        // asserts read back.
        v.SaveExportSheetSettings(false);

        Assert.Equal(template.Id.Value, SettingTools.GetElemIdProjectSetting(f.Doc, SchemaProvider.OptionSetViewTemplateSchema()).Value);
        Assert.Equal(box.Id.Value, SettingTools.GetElemIdProjectSetting(f.Doc, SchemaProvider.OptionSetScopeBoxSchema()).Value);

        v.SelExportDwgSetup = v.ExportDwgSetups.Single(s => s.ExportDWGSettings == setup);
        v.SaveExportSettings(false);
        // As Apply does: the list is read again, once each.
        v.RefreshViewSettings();
        // After the refresh, the setups list is rebuilt once, and the saved setup is selected
        // again.
        Assert.Equal(2, v.ExportDwgSetups.Count);
        Assert.Same(setup, v.SelExportDwgSetup.ExportDWGSettings);
    }
}
