' Hosts a grid of GroupAutoDimension rows whose DataContext is an AutoDimSettings. Grid selection
' is copied into the settings, focused text boxes select their contents, and typed input is
' limited to integers when the project unit is metric.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports System.Collections.ObjectModel

Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.Common.Models

Namespace Views
Partial Public Class GroupAutoDimCtrl
    Inherits UserControl

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    ''' <summary>
    ''' With the whole text selected, the first keystroke replaces the old value.
    ''' </summary>
    Private Sub TextBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        Dim tb As TextBox = CType(sender, TextBox)
        tb.SelectAll()
    End Sub

    Private Sub DgListGroupAutoDimension_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DgListGroupAutoDimension.SelectionChanged
        If Me.DataContext Is Nothing Then Return
        ' Each selection change assigns a new collection and refills it from SelectedItems, so the
        ' settings hold only the current selection.
        CType(Me.DataContext, AutoDimSettings).SelectedItemGroupAutoDimension = New ObservableCollection(Of GroupAutoDimension)
        For Each item As Object In DgListGroupAutoDimension.SelectedItems
            CType(Me.DataContext, AutoDimSettings).SelectedItemGroupAutoDimension.Add(CType(item, GroupAutoDimension))
        Next
    End Sub

    Private Sub TextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' The project unit is read on every keystroke. Under METRIC, a chunk such as "7" parses
        ' and is kept, while "." or "-" fails Integer.TryParse and is blocked. Other units accept
        ' any input here.
        Dim unit As Enums.DisplayUnit = UnitUtils.ConverterUnitUtils.GetProjectUnit
        If unit = Enums.DisplayUnit.METRIC Then
            Dim val As Integer
            e.Handled = Not Integer.TryParse(e.Text, val)
        End If

    End Sub

End Class
End Namespace
