' Pairs a name with a checked flag, both as dependency properties, so a WPF list can show named
' items the user ticks on or off; the constructor sets the name and always starts the item
' unchecked.
Imports System.Windows

Namespace Models
    Public Class GroupLevelDim
        Inherits DependencyObject

        Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(GroupLevelDim))
        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(GroupLevelDim))


        Public Property IsChecked As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get

            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property
        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get

            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Sub New(ByVal name As String)
            ' Me is needed because the parameter has the same name as the property.
            Me.Name = name
            IsChecked = False
        End Sub

    End Class
End Namespace
