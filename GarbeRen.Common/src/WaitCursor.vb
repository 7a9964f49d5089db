Imports System.Windows.Input

''' <summary>
''' Shows the wait cursor until disposed: Using New WaitCursor() ... End Using.
''' </summary>
Public Class WaitCursor
    Implements IDisposable

    Private ReadOnly _previous As Cursor

    Public Sub New()
        _previous = Mouse.OverrideCursor
        Mouse.OverrideCursor = Cursors.Wait
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Mouse.OverrideCursor = _previous
    End Sub
End Class
