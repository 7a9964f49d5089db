Imports System.Windows.Forms

Namespace DI
Public Class MessageBoxService
    Implements IMessageBoxService

    ''' <summary>
    ''' Shows a Windows Forms message box and returns the button the user pressed.
    ''' </summary>
    Public Function Show(text As String, caption As String, buttons As MessageBoxButtons) As DialogResult Implements IMessageBoxService.Show
        Return MessageBox.Show(text, caption, buttons)
    End Function

End Class
End Namespace
