' Attached properties that mirror a ScrollViewer's horizontal scroll position into a bindable
' value and apply that value back. IsEnabled subscribes the viewer to ScrollChanged, each scroll
' writes the current offset into HorizontalOffset, and any change to HorizontalOffset scrolls the
' viewer to it. Both callbacks act only on ScrollViewer targets; other elements accept the values
' but nothing happens.
Imports System.Windows

Namespace Helpers
Public Class ScrollViewerOffsetBehavior
    ' Attached property to bind horizontal offset
    Public Shared ReadOnly HorizontalOffsetProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("HorizontalOffset", GetType(Double),
                                           GetType(ScrollViewerOffsetBehavior),
                                           New PropertyMetadata(0.0, AddressOf OnHorizontalOffsetChanged))

    Public Shared Function GetHorizontalOffset(scrollViewer As DependencyObject) As Double
        Return CDbl(scrollViewer.GetValue(HorizontalOffsetProperty))
    End Function

    Public Shared Sub SetHorizontalOffset(scrollViewer As DependencyObject, value As Double)
        scrollViewer.SetValue(HorizontalOffsetProperty, value)
    End Sub

    ''' <summary>
    ''' The callback runs only when the stored value actually changes, so writing back the offset
    ''' the viewer already has does not call ScrollToHorizontalOffset again.
    ''' </summary>
    Private Shared Sub OnHorizontalOffsetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim viewer = TryCast(d, System.Windows.Controls.ScrollViewer)
        If viewer IsNot Nothing Then
            viewer.ScrollToHorizontalOffset(CDbl(e.NewValue))
        End If
    End Sub

    ' Attached property to enable/disable offset binding on ScrollViewer
    Public Shared ReadOnly IsEnabledProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsEnabled", GetType(Boolean),
                                           GetType(ScrollViewerOffsetBehavior),
                                           New PropertyMetadata(False, AddressOf OnIsEnabledChanged))

    Public Shared Function GetIsEnabled(scrollViewer As DependencyObject) As Boolean
        Return CBool(scrollViewer.GetValue(IsEnabledProperty))
    End Function

    Public Shared Sub SetIsEnabled(scrollViewer As DependencyObject, value As Boolean)
        scrollViewer.SetValue(IsEnabledProperty, value)
    End Sub

    Private Shared Sub OnIsEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim viewer = TryCast(d, System.Windows.Controls.ScrollViewer)
        If viewer IsNot Nothing Then
            ' The change callback fires only when the value differs, so setting True twice does
            ' not add a second handler, and setting False on a viewer never enabled removes
            ' nothing.
            If CBool(e.NewValue) Then
                AddHandler viewer.ScrollChanged, AddressOf ScrollViewer_ScrollChanged
            Else
                RemoveHandler viewer.ScrollChanged, AddressOf ScrollViewer_ScrollChanged
            End If
        End If
    End Sub

    Private Shared Sub ScrollViewer_ScrollChanged(sender As Object, e As System.Windows.Controls.ScrollChangedEventArgs)
        Dim viewer = TryCast(sender, System.Windows.Controls.ScrollViewer)
        If viewer IsNot Nothing Then
            ' For example, scrolling to 120 pixels sets HorizontalOffset to 120, which a binding
            ' can carry to another element.
            SetHorizontalOffset(viewer, viewer.HorizontalOffset)
        End If
    End Sub
End Class
End Namespace
