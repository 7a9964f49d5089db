''' <summary>
''' The garberen.xml a rule edit of the batch find and replace is checked against.
''' </summary>
Public Class OpenOptionRuleTool
    Public lspecFile As String
End Class
