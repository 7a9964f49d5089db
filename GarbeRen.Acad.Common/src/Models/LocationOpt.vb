' Extends ObjectOptBase with a collection of LocationOptCond conditions, a Delete flag and an
' ElementModel, each a dependency property so WPF bindings follow it. The constructor only creates
' the empty Conditions collection; Delete starts False and Element starts Nothing.
Imports System.Collections.ObjectModel
Imports System.Windows
Namespace Models
    Public Class LocationOpt
        Inherits ObjectOptBase

#Region "Dependency Properties"
        ''' <summary>
        ''' Each LocationOptCond is built with a reference back to its LocationOpt, but adding one
        ''' to this collection does not set that reference, and nothing here checks that the two
        ''' agree.
        ''' </summary>
        Public Shared ConditionsProperty As DependencyProperty = DependencyProperty.Register(NameOf(Conditions), GetType(ObservableCollection(Of LocationOptCond)), GetType(LocationOpt))
        Public Shared DeleteProperty As DependencyProperty = DependencyProperty.Register(NameOf(Delete), GetType(Boolean), GetType(LocationOpt))
        Public Shared ElementProperty As DependencyProperty = DependencyProperty.Register(NameOf(Element), GetType(ElementModel), GetType(LocationOpt))
#End Region

#Region "Public Properties"
        Public Property Conditions As ObservableCollection(Of LocationOptCond)
            Get
                Return GetValue(ConditionsProperty)
            End Get
            Set(value As ObservableCollection(Of LocationOptCond))
                SetValue(ConditionsProperty, value)
            End Set
        End Property
        Public Property [Delete] As Boolean
            Get
                Return GetValue(DeleteProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(DeleteProperty, value)
            End Set
        End Property
        Public Property Element As ElementModel
            Get
                Return GetValue(ElementProperty)
            End Get
            Set(ByVal value As ElementModel)
                SetValue(ElementProperty, value)
            End Set
        End Property
#End Region

#Region "Contructors"
        Public Sub New()
            ' Creating the collection here lets callers add conditions as soon as the object is
            ' constructed.
            Conditions = New ObservableCollection(Of LocationOptCond)
        End Sub
#End Region

    End Class
End Namespace
