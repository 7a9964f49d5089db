' A WinForms progress bar set up with a range and start value. UpdateProgress silently ignores
' out-of-range values rather than letting the Value setter throw.
Imports System.Windows.Forms
Public Class MyProgressBar
    Inherits System.Windows.Forms.ProgressBar

    Public Sub New(ByVal min As Integer, ByVal max As Integer, ByVal val As Integer)
        Me.Minimum = min
        Me.Maximum = max
        Me.Value = val
    End Sub

    Public Sub UpdateProgress(ByVal value As Integer)
        If value >= Me.Minimum And value <= Me.Maximum Then
            Me.Value = value
        End If
    End Sub

End Class
