Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common
Imports Xunit

Public Class LabelTests

    Private Shared Function ObjectLabels(db As Database) As List(Of MLeader)
        Using tr = db.TransactionManager.StartTransaction()
            Return DwgTools.GetObjectIdOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName, Nothing, db).
                Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), MLeader)).ToList()
        End Using
    End Function

    <Fact>
    Public Sub LabelsAreAddedOncePerAlikeRuleAndRemovedWithoutTouchingTheRules()
        NewProject()
        ' The two "A" lines lie 10 units apart, close enough to share one label; "" has none;
        ' "Z" names no option of the project.
        Dim db = OpenDrawing("Floor", "A", "A", "B", "", "Z").Database

        DwgTools.AddAllOptionLabels(Nothing, False, db)
        Dim labels = ObjectLabels(db)
        Assert.Equal(3, labels.Count)
        Assert.Single(labels.Where(Function(l) l.MText.Contents.Contains("Keep If") AndAlso l.MText.Contents.Contains("B}")))

        DwgTools.DeleteAllOptionLabels(Nothing, True, db)
        Assert.Empty(ObjectLabels(db))
        Assert.Equal({"A", "A", "B", "", "Z"}, RulesIn(db))

        ' Error labels mark only the rule that fails against garberen.xml, on their own layer.
        DwgTools.AddAllOptionLabels(Nothing, True, db)
        Dim errorLabel = Assert.Single(ObjectLabels(db))
        Assert.Contains("Z}", errorLabel.MText.Contents)
        Assert.Equal(GarbeRenDefaults.ErrorOptLabelLayerName, errorLabel.Layer)
    End Sub
End Class
