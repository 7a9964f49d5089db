' Holds the data shown by one review tab: the unit tab it summarizes and the options chosen there.
' Both are dependency properties, so assigning a new SelectedOptions collection, as
' ReviewSubmitTabViewModel does when rebuilding it, notifies bindings. Neither has a default, so
' both read as Nothing until set.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace ViewModels
    Public Class ReviewTabViewModel
        Inherits DependencyObject

        Public Shared ReadOnly UnitTabViewModelDataProperty As DependencyProperty =
            DependencyProperty.Register("UnitTabViewModelData", GetType(UnitTabViewModel), GetType(ReviewTabViewModel))

        Public Shared ReadOnly SelectedOptionsProperty As DependencyProperty =
            DependencyProperty.Register("SelectedOptions", GetType(ObservableCollection(Of OptSel)), GetType(ReviewTabViewModel))

        Public Sub New()

        End Sub

        Public Property UnitTabViewModelData As UnitTabViewModel
            Get
                Return GetValue(UnitTabViewModelDataProperty)
            End Get
            Set(value As UnitTabViewModel)
                SetValue(UnitTabViewModelDataProperty, value)
            End Set
        End Property

        Public Property SelectedOptions As ObservableCollection(Of OptSel)
            Get
                Return GetValue(SelectedOptionsProperty)
            End Get
            Set(value As ObservableCollection(Of OptSel))
                SetValue(SelectedOptionsProperty, value)
            End Set
        End Property

    End Class
End Namespace
