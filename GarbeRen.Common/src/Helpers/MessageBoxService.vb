' Implements IMessageBoxService with the standard WPF message box, returning its result unchanged.
Imports System.Windows

Namespace Helpers
Public Class MessageBoxService
    Implements IMessageBoxService

    Public Function Show(messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult Implements IMessageBoxService.Show
        Return System.Windows.MessageBox.Show(messageBoxText, caption, button, icon)
    End Function

    Public Function ShowConfirmation(messageBoxText As String, caption As String, confirmButtonText As String) As Boolean Implements IMessageBoxService.ShowConfirmation
        ' Shown with OK and Cancel buttons; only OK gives True, so Cancel or closing the box gives
        ' False.
        Return System.Windows.MessageBox.Show(messageBoxText, caption, MessageBoxButton.OKCancel, MessageBoxImage.Question) = MessageBoxResult.OK
    End Function
End Class
End Namespace
