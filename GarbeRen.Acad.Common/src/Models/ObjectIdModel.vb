' Pairs an AutoCAD ObjectId with a display name as two dependency properties, so a WPF list can
' show a name and hand back the ObjectId of the chosen item.
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
    Public Class ObjectIdModel
        Inherits DependencyObject

#Region "Dependency Properites"
        Public Shared ObjectIdProperty As DependencyProperty = DependencyProperty.Register("ObjectId", GetType(ObjectId), GetType(ObjectIdModel))
        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(ObjectIdModel))
#End Region

#Region "Public Properties"
        Public Property ObjectId As ObjectId
            Get
                Return GetValue(ObjectIdProperty)
            End Get
            Set(ByVal value As ObjectId)
                SetValue(ObjectIdProperty, value)
            End Set
        End Property
        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get

            Set(ByVal value As String)
                SetValue(NameProperty, value)
            End Set
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Leaves ObjectId at its type's default value and Name as Nothing.
        ''' </summary>
        Sub New()
        End Sub

        ''' <summary>
        ''' Stores both values as given; ObjectId is a structure, so the property keeps its own
        ''' copy.
        ''' </summary>
        Sub New(ByVal _ObjID As ObjectId, ByVal _Name As String)
            ObjectId = _ObjID
            Name = _Name
        End Sub
#End Region

    End Class
End Namespace
