Imports System.Windows
Imports System.Windows.Controls

Namespace Views
    ''' <summary>
    ''' A button whose text content is cut to its width, as ContentTextTrimming sets
    ''' (used by the AutoCAD side's ServerMonitor toolbar).
    ''' </summary>
    Public Class tortetorButton
        Inherits Button

        Public Shared ReadOnly ContentTextTrimmingProperty As DependencyProperty =
            DependencyProperty.Register("ContentTextTrimming", GetType(TextTrimming), GetType(tortetorButton),
                                        New PropertyMetadata(TextTrimming.None))

        Public Property ContentTextTrimming As TextTrimming
            Get
                Return CType(GetValue(ContentTextTrimmingProperty), TextTrimming)
            End Get
            Set(value As TextTrimming)
                SetValue(ContentTextTrimmingProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnContentChanged(oldContent As Object, newContent As Object)
            MyBase.OnContentChanged(oldContent, newContent)
            Dim text = TryCast(newContent, String)
            If text IsNot Nothing Then
                Dim block As New TextBlock With {.Text = text}
                block.SetBinding(TextBlock.TextTrimmingProperty,
                                 New Data.Binding("ContentTextTrimming") With {.Source = Me})
                Content = block
            End If
        End Sub
    End Class
End Namespace
