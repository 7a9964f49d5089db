' Represents a named drawing that carries a check flag, for binding to a checkable list.
Imports System.Windows

Namespace Models
    Public Class DrawingModel
        Inherits DependencyObject

        ''' <summary>
        ''' Registered without metadata, so a new drawing starts unchecked.
        ''' </summary>
        Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(DrawingModel))

        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(DrawingModel))

        Public Property IsChecked As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Name is the only field DrawingComparer compares, so two drawings that differ only in
        ''' IsChecked count as duplicates there.
        ''' </summary>
        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(ByVal value As String)
                SetValue(NameProperty, value)
            End Set
        End Property
    End Class
End Namespace
