' Describes one element by text id, handle and category, together with the FileModel it belongs
' to, as bindable dependency properties. The class has no constructor of its own, so callers must
' set every property after creating it.
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Models
    Public Class ElementModel
        Inherits DependencyObject

        ''' <summary>
        ''' All four properties are registered without metadata, so each one is Nothing until a
        ''' caller assigns it.
        ''' </summary>
        Public Shared IdProperty As DependencyProperty = DependencyProperty.Register("Id", GetType(String), GetType(ElementModel))

        ''' <summary>
        ''' Holds the handle as text rather than as a live AutoCAD object, so it remains usable
        ''' without a reference to the database.
        ''' </summary>
        Public Shared HandleProperty As DependencyProperty = DependencyProperty.Register("Handle", GetType(String), GetType(ElementModel))

        ''' <summary>
        ''' Links the element to its FileModel from GarbeRen.Common.Models. That is the only
        ''' property here that is not a String.
        ''' </summary>
        Public Shared FileModelProperty As DependencyProperty = DependencyProperty.Register("FileModel", GetType(FileModel), GetType(ElementModel))

        Public Shared CategoryProperty As DependencyProperty = DependencyProperty.Register("Category", GetType(String), GetType(ElementModel))

        Public Property Id As String
            Get
                Return GetValue(IdProperty)
            End Get
            Set(ByVal value As String)
                SetValue(IdProperty, value)
            End Set
        End Property

        Public Property Handle As String
            Get
                Return GetValue(HandleProperty)
            End Get
            Set(ByVal value As String)
                SetValue(HandleProperty, value)
            End Set
        End Property

        Public Property FileModel As FileModel
            Get
                Return GetValue(FileModelProperty)
            End Get
            Set(ByVal value As FileModel)
                SetValue(FileModelProperty, value)
            End Set
        End Property

        Public Property Category As String
            Get
                Return GetValue(CategoryProperty)
            End Get
            Set(ByVal value As String)
                SetValue(CategoryProperty, value)
            End Set
        End Property

    End Class
End Namespace
