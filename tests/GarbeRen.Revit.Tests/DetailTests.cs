/*
 * Checks the detail workflow against the settings stored through f.Spec and against the
 * CollectDetails command. The first test saves a DetailSettingsModel and compares every field read
 * back. The second runs CollectDetails with nothing saved. The third builds a linked details file,
 * a bubble assigned one detail and a template sheet. It then checks the drafting view, sheet and
 * viewport the command creates and the numbers written back to the bubble.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using Xunit;

/// <summary>
/// Detail settings: what the detail settings window saves in garberen.xml and what the
/// detail collection of a solve reads back.
/// </summary>
public class DetailTests
{
    [Fact]
    public void DetailSettingsAreReadBackAsSaved()
    {
        var f = new SolveFixture();
        // The string and numeric fields each get a value no other field shares, so a field saved
        // under the wrong name, or dropped, shows up as a mismatch.
        var saved = new DetailSettingsModel
        {
            ReferenceProject = "Details", TemplateSheetUniqueId = "t-1", TemplateViewTitleUniqueId = "v-1", DestinationProjectGUID = "g-1",
            UseTemplateSheetParameters = true, ReplaceAllExistingDetails = true, RemoveAllUnassignedDetailsDetailBubbles = true,
            X = 1.5, Y = 2.25, NoOfRows = 3, NoOfColumns = 4, AreaWidth = 30, AreaHeight = 20, TitleVerticalOffset = 0.5, TitleHorizontalOffset = 0.25,
            SheetSort = "DETAILS", SheetSubsort = "WALLS", SheetName = "Wall Details", SheetNumber = "D1", GroupDetailsBySort = true
        };
        // One row goes in each list; Assert.Single below fails if a row is lost or read back
        // twice.
        saved.SortSubSortRows.Add(new SortSubSortRowDataModel { Sort = "DETAILS", SubSort = "ROOF", SheetName = "Roof", InitialSheetNumber = "D5" });
        saved.PDFOutputSheetSets.Add(new PDFOutputSheetSetSetting { SheetSetName = "Permit", InsertPosition = DetailSheetInsertPosition.AfterSheet, AfterSheetNumber = "A3" });

        // Settings go to f.Spec rather than to the document, and the read uses the same spec.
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
        // Activated so the command has an active document to run against.
        f.UiApp.Activate(f.Doc);

        // The message box is WPF, which the stand-in refuses to show.
        var shown = ShownMessages.During(() => Assert.Throws<InvalidOperationException>(() => f.UiApp.RunCommand(new GarbeRen.Revit.Commands.CollectDetails(), out _)));

        // The first message shown is the request to check the settings; the test looks at no later
        // message.
        Assert.Equal("Please check Detail Settings.", shown[0]);
    }

    [Fact]
    public void CollectDetailsImportsTheAssignedDetailFromTheLinkOntoADetailSheet()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        // Details.rvt, linked, holds the drafting views WS-1 and RF-2.
        string file = Path.Combine(f.Dir, "Details.rvt");
        // An empty file gives the link a real path; its contents come from the document opened
        // from it on the next line.
        File.WriteAllText(file, "");
        var detailsDoc = f.Doc.Application.OpenDocumentFile(file);
        ViewDrafting.Create(detailsDoc, ElementId.InvalidElementId).Name = "WS-1";
        ViewDrafting.Create(detailsDoc, ElementId.InvalidElementId).Name = "RF-2";
        var link = RevitLinkType.Create(f.Doc, ModelPathUtils.ConvertUserVisiblePathToModelPath(file), new RevitLinkOptions(true)).ElementId;
        // The instance's LinkDocument is set to the document holding the two drafting views, which
        // is where the import finds WS-1.
        RevitLinkInstance.Create(f.Doc, link).LinkDocument = detailsDoc;
        // One bubble on the plan assigned WS-1.
        var bubbleType = f.Doc.AddElement(new AnnotationSymbolType { Family = f.Doc.AddElement(new Family { Name = DetailSettingTools.NameOfBubbleFamily }) });
        var bubble = f.Doc.AddElement(new AnnotationSymbol { TypeId = bubbleType.Id, OwnerViewId = f.Plan.Id }, BuiltInCategory.OST_GenericAnnotation);
        bubble.AddParameter(DetailSettingTools.ParameterNameOfDetailId, StorageType.String, "WS-1");
        bubble.AddParameter(DetailSettingTools.ParameterNameOfSheetNumber, StorageType.String, "");
        // Sheet and viewport numbers start empty; the command fills them, as the last assertion
        // checks.
        bubble.AddParameter(DetailSettingTools.ParameterNameOfViewPortNumber, StorageType.String, "");
        // The template sheet: a title block 3 ft by 2 ft.
        var templateSheet = f.Doc.AddElement(new FamilySymbol { Name = "Detail Sheet", BoundingBox = SolveFixture.Box(0, 0, 3, 2) }, BuiltInCategory.OST_TitleBlocks);
        // Settings for a 2 by 2 grid over a 30 by 20 area, with the new sheet to be named Details
        // and numbered D1 and no view title given.
        DetailSettingTools.SaveDetailSettings(f.Spec, new DetailSettingsModel { ReferenceProject = file, TemplateSheetUniqueId = templateSheet.UniqueId, TemplateViewTitleUniqueId = "", DestinationProjectGUID = "", NoOfRows = 2, NoOfColumns = 2, AreaWidth = 30, AreaHeight = 20, SheetSort = "", SheetSubsort = "", SheetName = "Details", SheetNumber = "D1" });

        // The closing message box is WPF, which the stand-in refuses to show.
        var shown = ShownMessages.During(() => Assert.Throws<InvalidOperationException>(() => f.UiApp.RunCommand(new GarbeRen.Revit.Commands.CollectDetails(), out _)));

        Assert.StartsWith("The command has completed successfully.", shown[0]);
        // WS-1 alone is copied in from the link and placed on a new detail sheet, whose numbers the bubble now shows.
        var imported = Assert.Single(new FilteredElementCollector(f.Doc).OfClass(typeof(ViewDrafting)).Cast<ViewDrafting>());
        var sheet = Assert.Single(new FilteredElementCollector(f.Doc).OfClass(typeof(ViewSheet)).Cast<ViewSheet>());
        var vp = Assert.Single(new FilteredElementCollector(f.Doc).OfClass(typeof(Viewport)).Cast<Viewport>());
        Assert.Equal(("WS-1", "Details", "D1", imported.Id, sheet.Id), (imported.Name, sheet.Name, sheet.SheetNumber, vp.ViewId, vp.SheetId));
        // The bubble now shows sheet D1 and viewport number 1, the first and only placement on
        // that sheet.
        Assert.Equal(("D1", "1"), (bubble.LookupParameter(DetailSettingTools.ParameterNameOfSheetNumber).AsString(), bubble.LookupParameter(DetailSettingTools.ParameterNameOfViewPortNumber).AsString()));
    }
}
