' Code-behind for the option browser window. It creates its own OptionBrowserViewModel as the
' DataContext and forwards each button click to the method of the same name on it. The grid
' selection handler mirrors the grid's selected rows into the view model's Options before asking
' it to update. Closing the window clears a shared static flag on OptionBrowserTool.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports GarbeRen.Acad.Common.ViewModel

Namespace Views
Public Class OptionBrowser
    Public Sub New()
        InitializeComponent()
        ' Every handler below casts DataContext back to OptionBrowserViewModel with DirectCast, so
        ' assigning a DataContext of another type would make each of them throw
        ' InvalidCastException.
        DataContext = New OptionBrowserViewModel()
    End Sub

    Private Sub RefreshAll(sender As Object, e As RoutedEventArgs)
        DirectCast(DataContext, OptionBrowserViewModel).RefreshAll(True)
    End Sub

    Private Sub OptionType_OnClick(sender As Object, e As RoutedEventArgs)
        DirectCast(DataContext, OptionBrowserViewModel).OptionType_OnClick()
    End Sub

    Private Sub Category_OnClick(sender As Object, e As RoutedEventArgs)
        DirectCast(DataContext, OptionBrowserViewModel).Category_OnClick()
    End Sub

    Private Sub Drawing_OnClick(sender As Object, e As RoutedEventArgs)
        DirectCast(DataContext, OptionBrowserViewModel).Drawing_OnClick()
    End Sub

    Private Sub AllDrawing_OnClick(sender As Object, e As RoutedEventArgs)
        DirectCast(DataContext, OptionBrowserViewModel).AllDrawing_OnClick()
    End Sub

    Private Sub dgOptionTools_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The collection is rebuilt on every selection change, so it matches the grid's
        ' SelectedItems order; selecting rows A and C gives a two-item collection holding A then
        ' C.
        DirectCast(DataContext, OptionBrowserViewModel).Options.SelOptionTools =
            New ObservableCollection(Of Models.OptionTool)
        For Each objSelItem In dgOptionTools.SelectedItems
            DirectCast(DataContext, OptionBrowserViewModel).Options.SelOptionTools.Add(
                    DirectCast(objSelItem, Models.OptionTool))
        Next
        ' With nothing selected and no single tool set, a blank OptionTool is assigned so
        ' SelOptionTool is not Nothing when the update runs.
        If dgOptionTools.SelectedItems.Count = 0 AndAlso
            DirectCast(DataContext, OptionBrowserViewModel).Options.SelOptionTool Is Nothing Then
            DirectCast(DataContext, OptionBrowserViewModel).Options.SelOptionTool = New Models.OptionTool
        End If
        ' Runs last so the view model sees the rebuilt selection.
        DirectCast(DataContext, OptionBrowserViewModel).UpdateSelectedViewModel()
    End Sub

    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        DirectCast(DataContext, OptionBrowserViewModel).RuleBuilder_Click()
        ' Focus moves to the rule text box only after the view model's handler has returned.
        Me.tbRule.Focus()
    End Sub

    Private Sub ActiveViewOnly_Click(sender As Object, e As RoutedEventArgs)
        DirectCast(DataContext, OptionBrowserViewModel).ActiveViewOnly_Click()
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs)
        OptionBrowserTool.TortetorOptionBrowserRunning = False
    End Sub
End Class

End Namespace
