using System;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Xunit;

/// <summary>
/// The Detail Browser: its view model as ExtApp.ShowDetailBrowser makes it, and the
/// bubble selection its handler makes in Revit when Revit is next idle.
/// </summary>
public class DetailBrowserTests
{
    /// <summary>
    /// Saves detail settings (the loaded link with the details, a template sheet and a view title)
    /// and gives a function that places a bubble of the bubble family, assigned a detail.
    /// </summary>
    private static Func<string, ElementId, AnnotationSymbol> SaveDetailSettingsAndBubbleFamily(SolveFixture f)
    {
        f.UiApp.Activate(f.Doc);
        string details = Path.Combine(f.Dir, "Details.rvt");
        File.WriteAllText(details, "");
        RevitLinkType.Create(f.Doc, ModelPathUtils.ConvertUserVisiblePathToModelPath(details), new RevitLinkOptions(true));
        var sheet = f.Doc.AddElement(new FamilySymbol { Name = "A1" }, BuiltInCategory.OST_TitleBlocks);
        var title = f.Doc.AddElement(new ElementType { Name = "Detail Title" });
        f.Doc.SetDefaultElementTypeId(ElementTypeGroup.ViewportType, title.Id);
        DetailSettingTools.SaveDetailSettings(f.Spec, new DetailSettingsModel { ReferenceProject = details, TemplateSheetUniqueId = sheet.UniqueId, TemplateViewTitleUniqueId = title.UniqueId, DestinationProjectGUID = "" });
        var family = f.Doc.AddElement(new Family { Name = DetailSettingTools.NameOfBubbleFamily });
        var type = f.Doc.AddElement(new AnnotationSymbolType { Family = family }, BuiltInCategory.OST_GenericAnnotation);
        return (detail, ownerView) =>
        {
            var b = f.Doc.AddElement(new AnnotationSymbol { TypeId = type.Id, OwnerViewId = ownerView }, BuiltInCategory.OST_GenericAnnotation);
            b.AddParameter(DetailSettingTools.ParameterNameOfDetailId, StorageType.String, detail);
            return b;
        };
    }

    [Fact]
    public void TheBrowserListsBubblesUnderTheirDetailsAndSelectsOneAtTheNextIdling()
    {
        var f = new SolveFixture();
        var bubble = SaveDetailSettingsAndBubbleFamily(f);
        // A bubble assigned WS-1 and one assigned RF-2 in the plan.
        var ws1 = bubble("WS-1", f.Plan.Id);
        var rf2 = bubble("RF-2", f.Plan.Id);

        // The browser's window has markup, which the stand-in refuses to show.
        Assert.Throws<InvalidOperationException>(() => f.App.ShowDetailBrowser(f.UiApp, f.Doc, f.Doc));
        var vm = (DetailBrowserViewModel)f.App.DetailBrowser.DataContext;

        Assert.Equal(new[] { ("RF-2", rf2.Id), ("WS-1", ws1.Id) }, vm.Details.OrderBy(d => d.ViewDraftingName).Select(d => (d.ViewDraftingName, Assert.Single(d.DetailBubbles).AnnoSym.Id)));
        vm.SelDetailBubbles.Add(vm.Details.Single(d => d.ViewDraftingName == "WS-1").DetailBubbles[0]);
        vm.SelectBubblesCommand.Execute(null);
        Assert.Empty(new UIDocument(f.Doc).Selection.GetElementIds());
        f.UiApp.RaiseIdling();

        Assert.Equal(new[] { ws1.Id }, new UIDocument(f.Doc).Selection.GetElementIds());
    }

    [Fact]
    public void RefreshKeepsABubbleThatHasNoOwnerView()
    {
        var f = new SolveFixture();
        var bubble = SaveDetailSettingsAndBubbleFamily(f);
        // Two bubbles assigned WS-1: one in the plan, one with no owner view.
        var inPlan = bubble("WS-1", f.Plan.Id);
        var noView = bubble("WS-1", ElementId.InvalidElementId);

        Assert.Throws<InvalidOperationException>(() => f.App.ShowDetailBrowser(f.UiApp, f.Doc, f.Doc));
        var vm = (DetailBrowserViewModel)f.App.DetailBrowser.DataContext;
        Assert.Single(vm.Views);

        // The second refresh filters the bubbles by the listed views.
        vm.RefreshCommand.Execute(null);

        Assert.Equal(new[] { inPlan.Id, noView.Id }, Assert.Single(vm.Details).DetailBubbles.Select(b => b.AnnoSym.Id).OrderBy(id => id.Value));
    }
}
