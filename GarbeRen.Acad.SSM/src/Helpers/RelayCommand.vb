Namespace Helpers
''' <summary>
''' The views' commands under the name this add-in imports: GarbeRen.Acad.Common's RelayCommand.
''' </summary>
Public Class RelayCommand
    Inherits GarbeRen.Acad.Common.Helpers.RelayCommand

    Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As Predicate(Of Object))
        MyBase.New(execute, canExecute)
    End Sub
End Class
End Namespace
