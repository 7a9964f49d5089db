' Prompts the AutoCAD user to select entities, with the selection filtered to TEXT entities,
' through the editor held by the Performer given to the constructor, and returns the picked object
' ids.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports GarbeRen.Common
Public Class LayerTextSelector

    Dim Performer As Performer
    Public Sub New(perf As Performer)
        Me.Performer = perf

    End Sub

    Public Function SelectEntities() As ObjectIdCollection
        'user is prompted to select text entities 
        Dim tvs(0) As TypedValue
        ' The DxfCode.Start value "TEXT" admits only single-line text; MText entities carry the
        ' type name "MTEXT" and are filtered out.
        tvs.SetValue(New TypedValue(DxfCode.Start, "TEXT"), 0)
        Dim ss As PromptSelectionResult = Performer._ed.GetSelection(New SelectionFilter(tvs))

        'make sure all was selected
        Dim result As ObjectIdCollection

        ' There are three outcomes: OK gives the picked ids, None gives an empty collection, and
        ' any other status, such as a cancel, gives Nothing. Callers must therefore tell Nothing
        ' apart from an empty collection.
        If ss.Status = PromptStatus.OK Then
            result = New ObjectIdCollection(ss.Value.GetObjectIds)
        ElseIf ss.Status = PromptStatus.None Then
            Return New ObjectIdCollection
        Else
            Return Nothing
        End If

        Return result

    End Function
End Class
