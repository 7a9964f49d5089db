' Keeps the view model's selected-row count in step with the routines grid each time its selection
' changes.
Option Explicit On
Option Infer On

Imports System.Windows
Imports System.Windows.Controls

Namespace Views

Public Class SolveRoutinesOptionType
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub DgSolveRoutines_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If DataContext Is Nothing Then Return
        ' Assumes the DataContext is a SolveRoutinesOptionTypeViewModel.
        CType(DataContext, ViewModel.SolveRoutinesOptionTypeViewModel).CountSelectedItem = DgSolveRoutines.SelectedItems.Count
    End Sub

End Class

End Namespace
