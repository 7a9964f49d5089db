' Base class for option models that carry drawing entities: a single Entity in Ent and a
' collection of entities in Ents, both stored as dependency properties.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
Public Class ObjectOptBase
    Inherits DependencyObject

    Public Property Ent As Entity
        Get
            Return GetValue(EntProperty)
        End Get
        Set(value As Entity)
            SetValue(EntProperty, value)
        End Set
    End Property
    Public Shared EntProperty As DependencyProperty = DependencyProperty.Register("Ent", GetType(Entity), GetType(ObjectOptBase))
    Public Property Ents As ObservableCollection(Of Entity)
        Get
            Return GetValue(EntsProperty)
        End Get
        Set(value As ObservableCollection(Of Entity))
            SetValue(EntsProperty, value)
        End Set
    End Property
    Public Shared EntsProperty As DependencyProperty = DependencyProperty.Register("Ents", GetType(ObservableCollection(Of Entity)), GetType(ObjectOptBase))

    ''' <summary>
    ''' Each instance gets its own collection here, because a collection given as the registered
    ''' default value would be shared by every instance.
    ''' </summary>
    Public Sub New()
        Me.Ents = New ObservableCollection(Of Entity)
    End Sub
End Class
End Namespace
