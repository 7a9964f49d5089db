' Sets WPF's application-wide cursor override behind IMouseService; Nothing removes the override.
Imports System.Windows.Input

Namespace DI
Public Class MouseService
    Implements IMouseService

    Public Sub OverrideCursor(cur As Cursor) Implements IMouseService.OverrideCursor
        Mouse.OverrideCursor = cur
    End Sub

End Class
End Namespace
