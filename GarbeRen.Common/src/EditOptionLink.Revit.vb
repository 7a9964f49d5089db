''' <summary>
''' The Revit add-in opens the option link editor with isRevit set, so the option group and option
''' dialogs it opens show the Revit fields (EditOptSel shows the option number). The two-argument
''' constructor leaves it False, as the AutoCAD side uses it.
''' </summary>
Partial Public Class EditOptionLink

    Private isRevit As Boolean

    Public Sub New(ByVal _isRevit As Boolean, ByVal _linkfile As String, Optional ByVal _lspecfile As String = "")
        Me.New(_linkfile, _lspecfile)
        isRevit = _isRevit
    End Sub

End Class
