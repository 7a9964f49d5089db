' Code-behind for a WPF control whose text boxes select all their text on focus and, in metric
' projects, accept only integer input.
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UnitUtils
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Views

Public Class AutoDimCtrl

    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim box = CType(sender, TextBox)
        box.SelectAll()
    End Sub

    ''' <summary>
    ''' Filtering applies only when DataContext is an AutoDimSettings with a Document whose project
    ''' unit is METRIC. There, "5" passes, while "." or "-" fails Integer.TryParse and is swallowed
    ''' by setting Handled.
    ''' </summary>
    Private Sub TextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        Dim settings = TryCast(DataContext, AutoDimSettings)
        If settings IsNot Nothing AndAlso settings.Document IsNot Nothing Then
            If ConverterUnitUtils.GetProjectUnit(settings.Document) = Enums.DisplayUnit.METRIC Then
                Dim number As Integer
                e.Handled = Not Integer.TryParse(e.Text, number)
            End If
        End If
    End Sub
End Class
End Namespace
