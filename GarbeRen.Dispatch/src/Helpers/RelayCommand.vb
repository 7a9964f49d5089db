Namespace Helpers
''' <summary>
''' The window's commands under the name this program imports: GarbeRen.Common's RelayCommand.
''' </summary>
Public Class RelayCommand
    Inherits GarbeRen.Common.Helpers.RelayCommand

    Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As Predicate(Of Object))
        MyBase.New(execute, canExecute)
    End Sub
End Class
End Namespace
