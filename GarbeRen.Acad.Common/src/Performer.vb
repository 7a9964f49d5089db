Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' The editor a selector prompts through (LayerTextSelector, HashWatch).
''' </summary>
Public Class Performer
    Public _ed As Editor

    Public Sub New(ed As Editor)
        _ed = ed
    End Sub
End Class
