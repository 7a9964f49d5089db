' Wraps a level name as a bindable dependency property.
Imports System.Windows

Namespace Models
    Public Class DimLevelModel
        Inherits DependencyObject

        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(DimLevelModel))

        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(ByVal value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The only constructor, so every level is created with a name. Nothing is accepted as a
        ''' name.
        ''' </summary>
        Public Sub New(ByVal nameLevel As String)
            Name = nameLevel
        End Sub

    End Class
End Namespace
