Imports System.Windows

Namespace Interfaces

    ''' <summary>
    ''' Message boxes behind an interface, so view models can be given another implementation.
    ''' </summary>
    Public Interface IMessageBoxService
        Function Show(messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
        Function ShowConfirmation(messageBoxText As String, caption As String, confirmButtonText As String) As Boolean
    End Interface

End Namespace
