Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports Xunit

Public Class MatchOptionsTests

    <Fact>
    Public Sub MatchInPlaceOptionsCopiesTheSourcesObjectOptionToEachPickedObject()
        Dim doc = OpenDrawing(New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)), New Line(New Point3d(0, 10, 0), New Point3d(10, 10, 0)),
                              New Circle(New Point3d(50, 50, 0), Vector3d.ZAxis, 5), New Line(New Point3d(0, 30, 0), New Point3d(10, 30, 0)))
        ' Creates the project's garberen.xml in the parent of the drawing's folder, beside
        ' Elements, as in the test projects.
        GarbeRen.Common.GarbeRenXml.CreateNewFileIfDontExist(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(doc.Name), "..", "garberen.xml"))
        Dim ents As List(Of Entity)
        Using tr = doc.Database.TransactionManager.StartTransaction()
            ents = ModelSpace(doc.Database, tr)
        End Using
        ' Only the first line carries an option, and it is the source.
        DwgTools.SaveObjectOpt(ents(0), New ObjectOpt With {.Rule = "A or B", .ElseIfRule = "", .ElseIfLayer = New LayerModel()}, doc.Database)
        ' The source, then the circle, the source again (passed over), the second line, then Esc.
        For Each e In {ents(0), ents(2), ents(0), ents(1)}
            doc.Editor.PreparedResults.Enqueue(New PromptEntityResult(PromptStatus.OK, e.ObjectId))
        Next

        Call New Commands().tortetorMatchInPlaceOptions()

        ' The source, the circle and the second line end with "A or B"; the source keeps its own
        ' option.
        Assert.Equal({"A or B", "A or B", "A or B"}, {0, 1, 2}.Select(Function(i) DwgTools.GetObjectOpt(ents(i), doc.Database)?.Rule))
        ' The fourth entity was never picked, so it has no option.
        Assert.Null(DwgTools.GetObjectOpt(ents(3), doc.Database))
        ' Four prompts were answered, plus the one that found the queue empty and ended the loop.
        Assert.Equal(5, doc.Editor.Prompts.Count)
    End Sub

    <Fact>
    Public Sub MatchInPlaceOptionsCanBeConfirmedForTextAlone()
        ' Only the text option chosen in the Match In Place Options window: OK confirms it.
        Dim v As New Views.MatchInPlaceOptions(Nothing) With {.MatchTextOpt = True}
        ' With only text chosen, OK can run.
        Assert.True(v.OkCommand.CanExecute(Nothing))
    End Sub
End Class
