Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports Xunit

Public Class OptionRuleTests

    <Fact>
    Public Sub ObjectOptionIsKeptOnTheEntityAndInTheSavedDrawing()
        NewProject()
        Dim db = NewDrawing("A and G2")
        Dim ln As Entity = DwgTools.GetAllObjectOpts(Nothing, False, db)(0).Ent
        Dim opt = DwgTools.GetObjectOpt(ln, db)
        Assert.Equal("A and G2", opt.Rule)
        Assert.Equal("", opt.ElseIfRule)

        Dim file = Path.Combine(Path.GetTempPath(), "garberen-acad-tests", Guid.NewGuid().ToString("N") & ".dwg")
        db.SaveAs(file, DwgVersion.Current)
        Using back As New Database(False, True)
            back.ReadDwgFile(file, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Assert.Equal({"A and G2"}, RulesIn(back))
        End Using
    End Sub
End Class
