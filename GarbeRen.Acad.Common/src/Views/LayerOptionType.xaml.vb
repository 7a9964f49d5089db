Imports System.Windows
Imports GarbeRen.Acad.Common.ViewModel

Namespace Views
Partial Public Class LayerOptionType

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Pushes the grid's selection count into the view model. This is skipped while no DataContext
    ''' is set.
    ''' </summary>
    Private Sub DgLayers_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If Me.DataContext Is Nothing Then Return
        CType(Me.DataContext, LayerOptionTypeViewModel).CountSelectedItem = DgLayers.SelectedItems.Count
    End Sub
End Class
End Namespace
