' Wraps an AutoCAD entity together with its handle and type name as bindable text, so a list can
' show them without reading the entity again.
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
    Public Class EntityModel
        Inherits DependencyObject

        Public Shared EntityProperty As DependencyProperty = DependencyProperty.Register("Entity", GetType(Entity), GetType(EntityModel))

        Public Shared HandleProperty As DependencyProperty = DependencyProperty.Register("Handle", GetType(String), GetType(EntityModel))

        Public Shared TypeProperty As DependencyProperty = DependencyProperty.Register("Type", GetType(String), GetType(EntityModel))

        Public Property Entity As Entity
            Get
                Return GetValue(EntityProperty)
            End Get
            Set(ByVal value As Entity)
                SetValue(EntityProperty, value)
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

        Public Property Type As String
            Get
                Return GetValue(TypeProperty)
            End Get
            Set(ByVal value As String)
                SetValue(TypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Uses empty strings rather than Nothing, so bound text shows blank on a model that has no
        ''' entity.
        ''' </summary>
        Public Sub New()
            Entity = Nothing
            Handle = ""
            Type = ""
        End Sub

        ''' <summary>
        ''' The entity must not be Nothing, because its Handle and RX class are read straight away.
        ''' </summary>
        Public Sub New(ByVal _ent As Entity)
            Entity = _ent
            ' Reads back through the Entity property just set, so Handle and Type describe the
            ' same entity that is stored.
            Handle = Entity.Handle.ToString
            ' Gives the name of the managed type mapped to the entity's RX class; for example, a
            ' Line entity yields "Line".
            Type = Entity.GetRXClass.GetRuntimeType.Name
        End Sub

    End Class
End Namespace
