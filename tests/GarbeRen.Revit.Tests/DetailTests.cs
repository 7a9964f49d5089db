using System;
using System.Linq;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using Xunit;

/// <summary>
/// Detail settings (job 23): what the detail settings window saves in garberen.xml and what the
/// detail collection of a solve reads back.
/// </summary>
public class DetailTests
{
    [Fact]
    public void DetailSettingsAreReadBackAsSaved()
    {
        var f = new SolveFixture();
        var saved = new DetailSettingsModel
        {
            ReferenceProject = "Details", TemplateSheetUniqueId = "t-1", TemplateViewTitleUniqueId = "v-1", DestinationProjectGUID = "g-1",
            UseTemplateSheetParameters = true, ReplaceAllExistingDetails = true, RemoveAllUnassignedDetailsDetailBubbles = true,
            X = 1.5, Y = 2.25, NoOfRows = 3, NoOfColumns = 4, AreaWidth = 30, AreaHeight = 20, TitleVerticalOffset = 0.5, TitleHorizontalOffset = 0.25,
            SheetSort = "DETAILS", SheetSubsort = "WALLS", SheetName = "Wall Details", SheetNumber = "D1", GroupDetailsBySort = true
        };
        saved.SortSubSortRows.Add(new SortSubSortRowDataModel { Sort = "DETAILS", SubSort = "ROOF", SheetName = "Roof", InitialSheetNumber = "D5" });
        saved.PDFOutputSheetSets.Add(new PDFOutputSheetSetSetting { SheetSetName = "Permit", InsertPosition = DetailSheetInsertPosition.AfterSheet, AfterSheetNumber = "A3" });

        DetailSettingTools.SaveDetailSettings(f.Spec, saved);
        var read = DetailSettingTools.GetDetailSettings(f.Spec);

        Assert.Equal(
            (saved.ReferenceProject, saved.TemplateSheetUniqueId, saved.TemplateViewTitleUniqueId, saved.DestinationProjectGUID, true, true, true),
            (read.ReferenceProject, read.TemplateSheetUniqueId, read.TemplateViewTitleUniqueId, read.DestinationProjectGUID, read.UseTemplateSheetParameters, read.ReplaceAllExistingDetails, read.RemoveAllUnassignedDetailsDetailBubbles));
        Assert.Equal((1.5, 2.25, 3, 4, 30.0, 20.0, 0.5, 0.25), (read.X, read.Y, read.NoOfRows, read.NoOfColumns, read.AreaWidth, read.AreaHeight, read.TitleVerticalOffset, read.TitleHorizontalOffset));
        Assert.Equal(("DETAILS", "WALLS", "Wall Details", "D1", true), (read.SheetSort, read.SheetSubsort, read.SheetName, read.SheetNumber, read.GroupDetailsBySort));
        var row = Assert.Single(read.SortSubSortRows);
        Assert.Equal(("DETAILS", "ROOF", "Roof", "D5"), (row.Sort, row.SubSort, row.SheetName, row.InitialSheetNumber));
        var set = Assert.Single(read.PDFOutputSheetSets);
        Assert.Equal(("Permit", DetailSheetInsertPosition.AfterSheet, "A3"), (set.SheetSetName, set.InsertPosition, set.AfterSheetNumber));
    }

    [Fact]
    public void CollectDetailsAsksForTheDetailSettingsBeforeAnyAreSaved()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);

        // The message box is WPF, which the stand-in refuses to show.
        var shown = ShownMessages.During(() => Assert.Throws<InvalidOperationException>(() => f.UiApp.RunCommand(new GarbeRen.Revit.Commands.CollectDetails(), out _)));

        Assert.Equal("Please check Detail Settings.", shown[0]);
    }
}
