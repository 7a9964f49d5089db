' Checks group auto-dimensioning from marker blocks through to a solved drawing, and the hiding of
' a dimension group. Three front-wall markers are placed and tagged with a group and level. The
' drawing's settings get a matching group row, and the drawing is saved and closed. SolveOptionSet
' then writes the solved copy for option set A.G2, which is opened from the option-set folder. In
' that copy the markers must be gone, rotated dimensions must take their place, and
' SetVisibleRotateDim must hide all of them.
Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class AutoDimTests

    <Fact>
    Public Sub TheSolveDimensionsTheGroupsWallMarkersAndTheDimensionGroupCanBeHidden()
        Dim spec = NewProject()
        Dim doc = OpenDrawing("Floor")
        ' Front wall markers of group Garage on Level 1, as the Auto Dim Blocks palette places them.
        Dim blocks As New AutoDimBlocks(doc)
        Dim markers As New List(Of BlockReference)
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(doc.Database), OpenMode.ForWrite)
            ' Markers at x 0, 120 and 300 should give dimensions of 120 (0 to 120), 180 (120 to
            ' 300) and an overall 300 (0 to 300).
            For Each x In {0, 120, 300}
                Dim br As New BlockReference(New Point3d(x, 0, 0), blocks.Wall_F)
                ms.AppendEntity(br)
                tr.AddNewlyCreatedDBObject(br, True)
                markers.Add(br)
            Next
            tr.Commit()
        End Using
        ' The markers are tagged after the transaction commits. The group and level here must
        ' match SelGroup and SelLevel in the settings row below.
        markers.ForEach(Sub(m) DwgTools.SaveAutoDimBlock(m, "Garage", "Level 1"))
        ' The drawing's group auto-dim settings, as the Settings window saves them.
        Dim ads = DwgTools.GetAutoDimSettings(doc, True)
        ads.UseAutoDims = True
        ads.UseGroupAutoDim = True
        ads.ListGroupAutoDimension = New ObjectModel.ObservableCollection(Of GroupAutoDimension) From {
            New GroupAutoDimension(ads.Layers, ads.DimStyles) With {.SelGroup = "Garage", .SelLevel = New ProjectLevel With {.Name = "Level 1"}, .SelLayer = ads.Layers(0), .SelStyle = ads.DimStyles(0)}}
        DwgTools.SaveAutoDimSettings(ads)
        ' The drawing is saved and all documents are closed before the solve, which reads the file
        ' named in the FileModel. The empty new document keeps one drawing open.
        doc.Save()
        CoreApp.DocumentManager.CloseAll()
        CoreApp.DocumentManager.Add("")

        Dim prj = ProjectBaseServices.Service.ProjectManager.OpenProject(OpenMode.ForRead, ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        ' The first option set in the spec is A.G2, and the FileModel points the solve at the
        ' saved Floor drawing of the Elements folder.
        SolveTools.SolveOptionSet(spec, New SolveItem(GarbeRenXml.GetOptSets(spec)(0), New FileModel("Floor", "Elements", doc.Name, FileCategory.Elements)), prj, New SolveLogFile())

        ' The solved drawing holds the dimensions in place of the markers.
        Dim solved = CoreApp.DocumentManager.Open(Path.Combine(Path.GetDirectoryName(doc.Name), GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, "A.G2", "Floor-A.G2.dwg"))
        Dim dims As List(Of RotatedDimension)
        Using tr = solved.Database.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(solved.Database), OpenMode.ForRead)
            ' Erased entities are left out, so markers the solve erased count as gone.
            Dim ents = ms.Cast(Of ObjectId).Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).Where(Function(o) Not o.IsErased).ToList()
            Assert.Empty(ents.OfType(Of BlockReference)())
            dims = ents.OfType(Of RotatedDimension)().ToList()
        End Using
        ' The lengths are sorted, so the order in which the dimensions were drawn does not matter.
        Assert.Equal({120.0, 180.0, 300.0}, dims.Select(Function(d) d.XLine1Point.DistanceTo(d.XLine2Point)).OrderBy(Function(l) l))

        ' Turn Off Dimension Group lists the group, and hides its dimensions once it is ticked.
        Dim dlg As New Views.DimGroupDlg()
        ' The dialog names the group as group and level joined by a hyphen.
        Assert.Equal("Garage-Level 1", Assert.Single(dlg.CheckBoxItems).Name)
        DwgTools.SetVisibleRotateDim("Garage-Level 1", 0)
        Using tr = solved.Database.TransactionManager.StartTransaction()
            Assert.All(dims, Sub(d) Assert.False(CType(tr.GetObject(d.ObjectId, OpenMode.ForRead), Entity).Visible))
        End Using
    End Sub
End Class
