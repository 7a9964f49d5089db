Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit

Public Class SolveTests

    <Fact>
    Public Sub SolvingAnOptionSetKeepsTheObjectsItsOptionsAllowAndWritesTheSolvedDrawing()
        Dim spec = NewProject()
        Dim mgr = ProjectBaseServices.Service.ProjectManager
        Dim prj = mgr.OpenProject(OpenMode.ForRead, mgr.CurrentProjectFileName.Path)
        Dim src = Path.Combine(prj.GetFullPath("Elements"), "Floor.dwg")
        NewDrawing("A", "B", "A and G2", "G3 or B", "").SaveAs(src, DwgVersion.Current)

        Dim si As New SolveItem(GarbeRenXml.GetOptSets(spec)(0), New FileModel("Floor", "Elements", src, FileCategory.Elements))
        Dim slf As New Models.SolveLogFile()
        SolveTools.SolveOptionSet(spec, si, prj, slf)

        Assert.Empty(slf.ErrorMessages)
        Dim solved = Path.Combine(prj.GetFullPath("Elements"), GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, "A.G2", "Floor-A.G2.dwg")
        Using db As New Database(False, True)
            db.ReadDwgFile(solved, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Assert.Equal({"A", "A and G2", ""}, RulesIn(db))
        End Using
        Using db As New Database(False, True)
            db.ReadDwgFile(src, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Assert.Equal(5, RulesIn(db).Count)
        End Using
    End Sub
End Class
