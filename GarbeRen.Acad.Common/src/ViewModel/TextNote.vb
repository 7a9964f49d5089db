Namespace ViewModel
    ''' <summary>
    ''' The command parameter type of MainOptionTypeViewModel.CopyIdCommand; the command reads
    ''' the selected elements, not its parameter.
    ''' </summary>
    Public Class TextNote
    End Class
End Namespace
