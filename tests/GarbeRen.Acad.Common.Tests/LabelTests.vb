Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common
Imports Xunit

Public Class LabelTests

    <Fact>
    Public Sub LabelsAreAddedOncePerAlikeRuleAndRemovedWithoutTouchingTheRules()
        NewProject()
        ' The two "A" lines lie 10 units apart, close enough to share one label; "" has none.
        Dim db = OpenDrawing("Floor", "A", "A", "B", "").Database

        DwgTools.AddAllOptionLabels(Nothing, False, db)
        Dim labels = DwgTools.GetObjectIdOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName, Nothing, db)
        Assert.Equal(2, labels.Count)
        Using tr = db.TransactionManager.StartTransaction()
            Dim texts = labels.Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), MLeader).MText.Contents).ToList()
            Assert.Single(texts.Where(Function(t) t.Contains("Keep If") AndAlso t.Contains("B}")))
        End Using

        DwgTools.DeleteAllOptionLabels(Nothing, True, db)
        Assert.Empty(DwgTools.GetObjectIdOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName, Nothing, db))
        Assert.Equal({"A", "A", "B", ""}, RulesIn(db))
    End Sub
End Class
