Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit

Public Class SolveOptionSetsTests

    <Fact>
    Public Sub EachSolvedOptionSetIsLoggedAsItsOwnRun()
        Dim doc = OpenDrawing(New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)))
        ' The spec is placed beside the project's .apj file, which is where the solve command
        ' reads it.
        Dim apj = ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path
        Dim spec = Path.Combine(Path.GetDirectoryName(apj), "garberen.xml")
        GarbeRenXml.CreateNewFileIfDontExist(spec)
        Dim ext As New OptGroup("1", "Exterior", "", False, False) With {.Code = "EXT"}
        GarbeRenXml.AddOptGroup(spec, ext)
        ' Two option sets, A and B, each holding a single option of that code in the Exterior
        ' group coded EXT.
        For Each code In {"A", "B"}
            Dim ost As New OptSet(code, code)
            ost.OptSels.Add(New OptSel(code, code, "", code, False, ext))
            GarbeRenXml.AddOptSel(spec, ost.OptSels(0))
            GarbeRenXml.AddOptSet(spec, ost)
        Next
        Dim fm As New FileModel("Floor", "Elements", doc.Name, FileCategory.Elements)
        ' One solve item per option set, each pointing at the same floor drawing.
        Dim items = GarbeRenXml.GetOptSets(spec).Select(Function(ost) New SolveItem(ost, fm)).ToList()

        Call New TortetorSolveOptionSetsCommand(New SolveCommonService()).SolveOptionSetItems(spec, False, ProjectBaseServices.Service.ProjectManager.OpenProject(OpenMode.ForRead, apj), New FileInfo(apj), items)

        Dim history As New Views.SolveHistory()
        history.RefreshAll()
        ' Besides its own option, each log records ALWAYS and the group code EXT. The runs are
        ' sorted before comparing, so the order in which they ran does not matter.
        Assert.Equal({"A: A ALWAYS EXT", "B: ALWAYS B EXT"}, history.SolveLogs.Select(Function(l) l.OptionSet & ": " & String.Join(" ", l.SelectedOptions.Select(Function(o) o.Code))).OrderBy(Function(s) s))
    End Sub

End Class
