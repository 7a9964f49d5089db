Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.ViewModel
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit

''' <summary>
''' These tests cover OptionBrowserViewModel: the list of options found in the project's drawings
''' and in its solve routines, the drawing and rule filters, and Remove.
''' </summary>
Public Class OptionBrowserTests

    <Fact>
    Public Sub TheBrowserListsTheProjectsOptionsAndRemovesOneFromItsClosedDrawing()
        Dim spec = NewProject()
        Dim dir = Path.GetDirectoryName(spec)
        ' Alike rules on one drawing make one entry; "Z" names no option of the project.
        NewDrawing("A", "A", "Z").SaveAs(Path.Combine(dir, "Elements", "Floor.dwg"), DwgVersion.Current)
        ' Roof goes in a second category folder, so the list spans two drawings.
        NewDrawing("B").SaveAs(Path.Combine(dir, "Constructs", "Roof.dwg"), DwgVersion.Current)
        GarbeRenXml.AddSolveRoutine(spec, New AcadSolveRoutine With {.Rule = "G2", .ActionString = "ZOOM E", .IsEnabled = True, .GUID = Guid.NewGuid().ToString()})

        ' What the Option Browser window shows on opening.
        Dim vm As New OptionBrowserViewModel()

        Dim tools = vm.Options.OptionTools
        ' Each entry reads type|condition|element count|has errors: the two A lines share one
        ' entry with 2 elements, only Z is flagged, drawing options come before the solve routine,
        ' and the routine's condition has no "Keep If".
        Assert.Equal({"Object Option|Keep If A|2|False", "Object Option|Keep If Z|1|True", "Object Option|Keep If B|1|False", "Solve Routines|G2|1|False"},
                     tools.Select(Function(t) $"{t.TypeDisplay}|{t.Condition}|{t.Elems.Count}|{t.HasErrors}"))
        ' With every drawing checked and no rule filter, the scope names the whole project.
        Assert.Equal("Plan project", vm.SearchScope)
        Assert.Equal(2, vm.ListOfDrawings.Drawings.Count)

        ' Remove, once confirmed, takes the option off the entities of its drawing and lists again.
        Dim a = tools(0)
        ' Passing every element of the entry removes the option from both A lines; Floor is
        ' closed, so the result is checked on disk.
        OptionBrowserTool.RemoveMainOptionTool(vm, a, a.Elems)

        Using floor As New Database(False, True)
            floor.ReadDwgFile(Path.Combine(dir, "Elements", "Floor.dwg"), FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Assert.Equal({"Z"}, RulesIn(floor))
        End Using
        ' The list is rebuilt without the removed entry, and the rest keep their order.
        Assert.Equal({"Keep If Z", "Keep If B", "G2"}, vm.Options.OptionTools.Select(Function(t) t.Condition))
    End Sub

    <Fact>
    Public Sub TheDrawingAndRuleFiltersNarrowTheListAndItsScope()
        Dim spec = NewProject()
        Dim dir = Path.GetDirectoryName(spec)
        NewDrawing("A", "Z").SaveAs(Path.Combine(dir, "Elements", "Floor.dwg"), DwgVersion.Current)
        NewDrawing("B and G2").SaveAs(Path.Combine(dir, "Constructs", "Roof.dwg"), DwgVersion.Current)
        GarbeRenXml.AddSolveRoutine(spec, New AcadSolveRoutine With {.Rule = "G2", .ActionString = "ZOOM E", .IsEnabled = True, .GUID = Guid.NewGuid().ToString()})
        Dim vm As New OptionBrowserViewModel()

        ' Unchecking Floor in the drawing list leaves Roof and the settings options.
        vm.ListOfDrawings.Drawings.Single(Function(d) d.Name.Contains("Floor")).IsChecked = False
        ' Drawing_OnClick followed by RefreshAll(True) applies a changed check box to the list.
        vm.Drawing_OnClick()
        vm.RefreshAll(True)
        Assert.Equal({"Keep If B and G2", "G2"}, vm.Options.OptionTools.Select(Function(t) t.Condition))
        ' With Floor unchecked, the scope names the one checked drawing plus the settings.
        Assert.Equal("Roof drawing And Settings dialog", vm.SearchScope)

        ' The rule filter matches any case, in drawing and settings options alike.
        vm.ConditionContains = "g2"
        vm.ListOfDrawings.Drawings.Single(Function(d) d.Name.Contains("Floor")).IsChecked = True
        vm.Drawing_OnClick()
        vm.RefreshAll(True)
        ' Floor is checked again, but its "A" and "Z" do not contain g2, so the list is unchanged;
        ' "B and G2" still matches although its case differs from the filter.
        Assert.Equal({"Keep If B and G2", "G2"}, vm.Options.OptionTools.Select(Function(t) t.Condition))
        ' The scope follows only the drawing checks, so the rule filter leaves it at the whole
        ' project.
        Assert.Equal("Plan project", vm.SearchScope)
    End Sub

    <Fact>
    Public Sub ADrawingThatCannotBeReadIsSkippedAndTheOthersAreStillListed()
        Dim spec = NewProject()
        Dim dir = Path.GetDirectoryName(spec)
        ' This .dwg holds plain text, so it cannot be read as a drawing.
        File.WriteAllText(Path.Combine(dir, "Elements", "Broken.dwg"), "not a drawing")
        NewDrawing("A").SaveAs(Path.Combine(dir, "Elements", "Floor.dwg"), DwgVersion.Current)
        GarbeRenXml.AddSolveRoutine(spec, New AcadSolveRoutine With {.Rule = "G2", .ActionString = "ZOOM E", .IsEnabled = True, .GUID = Guid.NewGuid().ToString()})

        Dim vm As New OptionBrowserViewModel()

        ' Floor's option and the solve routine are still listed even though Broken.dwg fails.
        Assert.Equal({"Keep If A", "G2"}, vm.Options.OptionTools.Select(Function(t) t.Condition))
        Assert.Equal("Plan project", vm.SearchScope)
    End Sub
End Class
