' Code-behind that keeps the view model's selected-item count in step with the lot sheet grid's
' selection.
Imports System.Windows.Controls
Imports GarbeRen.Acad.Common.ViewModel

Namespace Views
Public Class LotJobOptionType

    '########################################################################################################################
    'SelectionChanged  Start
    '########################################################################################################################

    Private Sub DgLotSheets_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        ' Selection events can fire before a view model is attached, so they are ignored until
        ' then.
        If DataContext Is Nothing Then
            Exit Sub
        End If

        ' DirectCast throws if the DataContext is any other type than LotJobOptionTypeViewModel.
        DirectCast(DataContext, LotJobOptionTypeViewModel).CountSelectedItem = DgLotSheets.SelectedItems.Count
    End Sub

    '########################################################################################################################
    'SelectionChanged  End
    '########################################################################################################################

End Class
End Namespace
