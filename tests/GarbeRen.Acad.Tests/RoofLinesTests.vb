Imports Autodesk.Aec.Arch.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports Xunit

Public Class RoofLinesTests

    <Fact>
    Public Sub RoofLinesMarkWhereEachPairOfPickedRoofSlabsMeetsInPlan()
        ' Two slabs 12 thick pitched toward each other meet at y = 50; the wall below is ignored.
        Dim south As New RoofSlab With {.Location = New Point3d(0, 0, 0), .ExteriorNormal = New Vector3d(0, -1, 1)}
        ' The slabs' normals tilt toward -y and +y from y = 0 and y = 100, so they meet midway, at
        ' y = 50.
        Dim north As New RoofSlab With {.Location = New Point3d(0, 100, 0), .ExteriorNormal = New Vector3d(0, 1, 1)}
        ' The plain line stands in for the wall and is part of the selection, so the command has
        ' to skip it itself.
        Dim doc = OpenDrawing(south, north, New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)))
        ' The prepared result answers the command's selection prompt with every model-space
        ' object, the line included.
        doc.Editor.PreparedResults.Enqueue(New PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(ModelSpaceIdsOf(doc.Database))))

        Call New Commands().RslvRoofLines()

        ' Exactly one roof line is produced for the single pair of slabs, and it must be an
        ' infinite construction line.
        Dim ridge = Assert.IsType(Of Xline)(Assert.Single(DwgTools.GetRoofLines()))
        Assert.Equal(50, ridge.BasePoint.Y, 6)
        Assert.Equal(0, ridge.BasePoint.Z)
        ' A zero change in y between the two points means the ridge runs along x, in plan at z =
        ' 0.
        Assert.Equal(0, ridge.SecondPoint.Y - ridge.BasePoint.Y, 6)
    End Sub

    Private Shared Function ModelSpaceIdsOf(db As Database) As ObjectId()
        Using tr = db.TransactionManager.StartTransaction()
            Return ModelSpace(db, tr).Select(Function(e) e.ObjectId).ToArray()
        End Using
    End Function
End Class
