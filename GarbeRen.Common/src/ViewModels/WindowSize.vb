Namespace ViewModels
''' <summary>
''' Mutable value holding a window's height, width and minimum width, each set only through the
''' constructor or directly.
''' </summary>
Public Structure WindowSize
    Public Height As Double
    Public Width As Double
    Public MinWidth As Double

    Public Sub New(height As Double, width As Double, minWidth As Double)
        Me.Height = height
        Me.Width = width
        Me.MinWidth = minWidth
    End Sub
End Structure
End Namespace
