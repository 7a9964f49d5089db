' Code-behind that mirrors the option tool element grid's current selection into the
' MainOptionTypeViewModel, both as a collection and as a count.
Imports System.Windows.Controls
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.ViewModel
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Logging

Namespace Views
Public Class MainOptionType

    '########################################################################################################################
    'SelectionChanged  Start
    '########################################################################################################################

    Private Sub dgOptionToolElements_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        ' Selection events arriving before a view model is attached are ignored.
        If DataContext Is Nothing Then
            Exit Sub
        End If

        Dim vm As MainOptionTypeViewModel = DirectCast(DataContext, MainOptionTypeViewModel)
        ' A new collection is assigned on every change instead of clearing the old one, so the
        ' view model's setter sees a fresh instance each time.
        vm.SelOptionToolElements = New ObjectModel.ObservableCollection(Of ElementModel)

        ' Each selected row is cast to ElementModel by the loop, so a row of any other type would
        ' throw here.
        For Each elem As ElementModel In dgOptionToolElements.SelectedItems
            vm.SelOptionToolElements.Add(elem)
        Next
        vm.CountSelectedItem = vm.SelOptionToolElements.Count
    End Sub

    '########################################################################################################################
    'SelectionChanged  End
    '########################################################################################################################

End Class
End Namespace
