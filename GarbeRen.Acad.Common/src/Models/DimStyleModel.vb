' Wraps a dimension style name as a bindable dependency property.
Imports System.Windows

Namespace Models
    Public Class DimStyleModel
        Inherits DependencyObject

        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(DimStyleModel))

        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(ByVal value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Leaves Name as Nothing. AutoDimSettings creates its initial DimStyle this way, so that
        ''' DimStyle has no name until one is assigned.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class
End Namespace
