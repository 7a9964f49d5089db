Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports GarbeRenXml = GarbeRen.Common.GarbeRenXml
Imports GlobalPriority = GarbeRen.Common.GlobalPriority
Imports Xunit
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class SettingsTests

    <Fact>
    Public Sub TheSettingsWindowIsFilledFromGarberenXmlTheProfileAndTheOpenProjectDrawings()
        Dim floor = OpenDrawing(New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)))
        ' Two layers with colours 1 and 2. Alt exists only to be the target of Brick's else-if
        ' branch.
        DwgTools.CreateLayer("Brick", 1, db:=floor.Database)
        DwgTools.CreateLayer("Alt", 2, db:=floor.Database)
        Dim brick = DwgTools.GetLayers(floor.Database, True).Single(Function(l) l.Name = "Brick")
        ' This layer option is the one read back at the end as "Keep If: A Else If: B Then: Alt".
        DwgTools.SaveLayerOpt(floor, brick.LayerTableRecord, New LayerOpt With {.Rule = "A", .ElseIfRule = "B", .ElseIfLayer = New LayerModel() With {.Name = "Alt"}})
        ' A solved copy open beside it is left out of the drawing settings.
        Dim solvedDir = Path.Combine(Path.GetDirectoryName(floor.Name), GarbeRen.Common.GarbeRenDefaults.SolvedCategory)
        Directory.CreateDirectory(solvedDir)
        ' The copy lives in the solved category folder beside the drawing, which is what marks it
        ' as solved.
        File.Copy(floor.Name, Path.Combine(solvedDir, "Floor-SOLVED.dwg"))
        CoreApp.DocumentManager.Open(Path.Combine(solvedDir, "Floor-SOLVED.dwg"))
        ' Opening the copy may change the active document, so the floor drawing is made active
        ' again before the settings are read.
        CoreApp.DocumentManager.MdiActiveDocument = floor
        ' Server settings kept in the AutoCAD profile.
        GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.SourceDrawingCleanupSettingName, "2")
        ' Profile values are stored as strings: "2" reads back as the Zip cleanup and "3" as the
        ' option-sets-first priority, per the asserts below.
        GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.GlobalPrioritySettingName, "3")
        GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultNotifyEmailAddressSettingName, "lots@builder.example")

        ' The steps of tortetorSettings up to showing its window.
        Dim cmd As New TortetorSettingsCommand()
        Dim spec = cmd.GetGarbeRenFilePath()
        GarbeRenXml.CreateNewFileIfDontExist(spec)
        Dim ps = GarbeRenXml.GetProjectSettings(spec)
        ' A value set on the project settings before InitializeSettings must appear as the
        ' window's user input, 12.5.
        ps.CenterLabelMaxObjectExtents = 12.5
        Dim v = cmd.InitializeSettings(spec, ps)
        ' PopulateDocumentSettings fills the auto-dim and layer lists from the open drawings of
        ' the current project.
        cmd.PopulateDocumentSettings(cmd.GetCurrentProject(), v)

        Assert.Equal(12.5, v.CenterLabelMaxObjectExtents.UserInputValue)
        Assert.Equal(Enums.SourceDrawingCleanup.Zip, v.SelSourceDrawingCleanup)
        Assert.Equal(GlobalPriority.Run_option_sets_first_And_then_lot_jobs, v.SelGlobalPriority)
        Assert.Equal("lots@builder.example", v.DefaultNotifyEmailAddress)
        ' Only the floor drawing is listed. The solved copy, although open, is excluded.
        Assert.Same(floor, Assert.Single(v.AutoDims).Document)
        ' The first (and only) auto-dim entry is preselected.
        Assert.Same(v.AutoDims(0), v.SelAutoDim)
        Dim layers = v.SelLayerOptionSetting.Layers
        Assert.Equal("Keep If: A Else If: B Then: Alt", layers.Single(Function(l) l.Name = "Brick").LayerOptDescription)
        ' A layer with no option saved on it gets an empty or missing description.
        Assert.True(String.IsNullOrEmpty(layers.Single(Function(l) l.Name = "Alt").LayerOptDescription))
    End Sub
    <Fact>
    Public Sub GroupAutoDimSettingsSavedForADrawingReadBackGroupByGroup()
        Dim doc = OpenDrawing()
        DwgTools.CreateLayer("Dims", 3, db:=doc.Database)
        ' GetAutoDimSettings with True is used to build settings to edit. The read-back below
        ' omits that argument.
        Dim ads = DwgTools.GetAutoDimSettings(doc, True)
        Dim dims = ads.Layers.Single(Function(l) l.Name = "Dims")
        ads.UseGroupAutoDim = True
        ads.ListGroupAutoDimension = New ObjectModel.ObservableCollection(Of GroupAutoDimension)
        ' Three rows, the middle one with no group, to show that a groupless row is dropped on
        ' save.
        For Each g In {"Garage", "", "House"}
            Dim row As New GroupAutoDimension(ads.Layers, ads.DimStyles) With {.SelGroup = g, .SelLayer = dims, .SelStyle = ads.DimStyles(0), .SelLevel = New Autodesk.Aec.Project.ProjectLevel With {.Name = "Level 1"}}
            ' Offsets are 24 plus the number of rows already added, so 24, 25 and 26. The dropped
            ' middle row's 25 must not appear.
            row.FrontOffset.UserInputValue = 24 + ads.ListGroupAutoDimension.Count
            ads.ListGroupAutoDimension.Add(row)
        Next

        ' What the Settings window saves for the drawing, read back as the auto-dim blocks read it.
        DwgTools.SaveAutoDimSettings(ads)
        Dim back = DwgTools.GetAutoDimSettings(doc)

        ' The row without a group is not kept.
        Assert.True(back.UseGroupAutoDim)
        ' "Standard" is the first dim style, chosen for every row. The two kept rows come back in
        ' their saved order.
        Assert.Equal({"Garage Level 1 Dims Standard 24", "House Level 1 Dims Standard 26"},
                     back.ListGroupAutoDimension.Select(Function(r) $"{r.SelGroup} {r.SelLevel.Name} {r.SelLayer.Name} {r.SelStyle.Name} {r.FrontOffset.UserInputValue}"))
    End Sub
End Class
