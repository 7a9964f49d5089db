/*
 * Drives QuickSheetsHandler requests and the CloneSheet dialog against a SolveFixture document,
 * then checks what they filled in on the pane or dialog. Two helpers tag views with
 * extensible-storage entities. Tagged writes an entity of the given schema in its own committed
 * transaction. MasterSetView marks a new plan with the master-set view schema and, when a code is
 * given, adds a second entity holding the option-set code. The tests pin which views count as
 * master-set views when sheets are listed, views are purged and sheets are cloned.
 */
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.EntityDao;
using GarbeRen.Revit;
using GarbeRen.Revit.Views;
using Xunit;

/// <summary>
/// Quick Sheets: the Quick Sheets pane's requests as its handler runs them, with the pane
/// holding what the handler fills.
/// </summary>
public class QuickSheetsTests
{
    private static View Tagged(SolveFixture f, View v, SchemaDto schema, string code = null)
    {
        // With a null code the entity is saved with no OptionSetCode set.
        var ent = EntityDaoFactory.CreateFromSchema(schema);
        if (code != null) ent.Set("OptionSetCode", code);
        using (var t = new Transaction(f.Doc, "tag")) { t.Start(); ElementDaoFactory.Create(v).SetEntity(ent); t.Commit(); }
        return v;
    }

    private static View MasterSetView(SolveFixture f, string name, string code = null)
    {
        // The view is first marked with the master-set view schema. The code, if any, goes on a
        // separate data-schema entity on the same view.
        var v = Tagged(f, ViewPlan.Create(f.Doc, ElementId.InvalidElementId, ElementId.InvalidElementId), SchemaProvider.MasterSetViewSchema());
        v.Name = name;
        return code == null ? v : Tagged(f, v, SchemaProvider.MasterSetDataSchema(), code);
    }

    [Fact]
    public void PaneListsSheetsBySortAndSubsortWithTheirMasterSetViews()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        GarbeRenXml.AddOptSet(f.Spec, new OptSet("S1", "Brick house"));
        var plans = ViewSheet.Create(f.Doc, ElementId.InvalidElementId);
        plans.AddParameter("Sheet Sort", StorageType.String, "Plans");
        plans.AddParameter("Sheet Subsort", StorageType.String, "Level 1");
        foreach (var v in new[] { MasterSetView(f, "Solved", "S1"), MasterSetView(f, "Untagged data"), ViewPlan.Create(f.Doc, ElementId.InvalidElementId, ElementId.InvalidElementId) })
            Viewport.Create(f.Doc, plans.Id, v.Id, XYZ.Zero);
        // This sheet has no sort or subsort parameters, so it lands in the "???" group ahead of
        // "Plans".
        ViewSheet.Create(f.Doc, ElementId.InvalidElementId);
        var pane = new QuickSheetsPanel();

        new QuickSheetsHandler { request = QuickSheetsRequest.RefreshAll, vQuickSheets = pane }.Execute(f.UiApp);

        Assert.Equal("S1", Assert.Single(pane.OptSets).Code);
        // Sheets without sort values fall under "???".
        Assert.Equal(new[] { "???", "Plans" }, pane.SheetGroups.Select(g => g.Name));
        // Sheets are nested by sort group, then subsort, then sheet.
        var sheet = Assert.Single(Assert.Single(pane.SheetGroups[1].SheetSubsorts, s => s.Name == "Level 1").Sheets);
        Assert.Same(plans, sheet.ViewSheet);
        // Only master-set views are listed, by option set code; views with no option data show "???".
        Assert.Equal(new[] { "???", "S1" }, sheet.Views.Select(v => v.OptSetCode));
    }

    [Fact]
    public void PurgeOffersOnlyMasterSetViewsOnNoSheet()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        MasterSetView(f, "Unplaced", "S1");
        // Tagged only with the old master-set schema, this view still counts. The prompt's 2 comes
        // from this view plus "Unplaced"; the placed view and the template are excluded.
        Tagged(f, ViewPlan.Create(f.Doc, ElementId.InvalidElementId, ElementId.InvalidElementId), SchemaProvider.MasterSetViewSchema_Old());
        Viewport.Create(f.Doc, ViewSheet.Create(f.Doc, ElementId.InvalidElementId).Id, MasterSetView(f, "Placed", "S1").Id, XYZ.Zero);
        MasterSetView(f, "Template").IsTemplate = true;
        int views = new FilteredElementCollector(f.Doc).OfClass(typeof(ViewPlan)).Count();

        var shown = ShownMessages.During(() => new QuickSheetsHandler { request = QuickSheetsRequest.PurgeViews, vQuickSheets = new QuickSheetsPanel() }.Execute(f.UiApp));

        // The user is asked first; unanswered, nothing goes.
        Assert.Equal("Purge (2) Master Set views?", Assert.Single(shown));
        // No answer is given to the prompt, so the view count is unchanged.
        Assert.Equal(views, new FilteredElementCollector(f.Doc).OfClass(typeof(ViewPlan)).Count());
    }

    [Fact]
    public void CloneSheetOpensBesideAScheduleAndOffersOnlyUnplacedMasterSetViews()
    {
        var f = new SolveFixture();
        var sheet = ViewSheet.Create(f.Doc, ElementId.InvalidElementId);
        var placed = MasterSetView(f, "Placed", "S1");
        // A filled sheet number marks this view as placed. The spare view's null sheet number
        // marks it as free.
        placed.AddParameter("Sheet Number", StorageType.String, "A101", BuiltInParameter.VIEWER_SHEET_NUMBER);
        Viewport.Create(f.Doc, sheet.Id, placed.Id, XYZ.Zero);
        var spare = MasterSetView(f, "Spare", "S1");
        spare.AddParameter("Sheet Number", StorageType.String, null, BuiltInParameter.VIEWER_SHEET_NUMBER);
        // A schedule has no sheet-number parameter.
        f.Doc.AddElement(new ViewSchedule { Name = "Door Schedule" });

        var dialog = new CloneSheet(f.Doc, new GarbeRen.Revit.Models.ViewSheetModel(sheet), new System.Collections.ObjectModel.ObservableCollection<OptSet>());

        // Only the spare view is offered. The placed view is excluded by its sheet number, and the
        // schedule, which has no sheet-number parameter, is skipped without error.
        Assert.Equal(new View[] { spare }, Assert.Single(dialog.Sheet.Views).FullAvailableViewList);
    }
}
