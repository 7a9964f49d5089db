' Holds the details of one error for display in WPF: a description, a message and a stack trace as
' strings, plus a collection of EntityModel items and one selected EntityModel. Every value lives
' in a dependency property, so bindings see changes made through the CLR wrappers, which only
' forward to GetValue and SetValue.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Models
    Public Class ErrorMessageModel
        Inherits DependencyObject

#Region "Dependency Properites"
        ''' <summary>
        ''' Registered without metadata, so this property and the ones below have no change callback
        ''' and read Nothing until the constructor or a caller sets them.
        ''' </summary>
        Public Shared DescriptionProperty As DependencyProperty = DependencyProperty.Register("Description", GetType(String), GetType(ErrorMessageModel))
        Public Shared StackTraceProperty As DependencyProperty = DependencyProperty.Register("StackTrace", GetType(String), GetType(ErrorMessageModel))
        Public Shared MessageProperty As DependencyProperty = DependencyProperty.Register("Message", GetType(String), GetType(ErrorMessageModel))
        Public Shared EntitiesProperty As DependencyProperty = DependencyProperty.Register("Entities", GetType(ObservableCollection(Of EntityModel)), GetType(ErrorMessageModel))
        Public Shared SelEntityProperty As DependencyProperty = DependencyProperty.Register("SelEntity", GetType(EntityModel), GetType(ErrorMessageModel))
#End Region

#Region "Public Properties"
        Public Property Description As String
            Get
                Return GetValue(DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetValue(DescriptionProperty, value)
            End Set
        End Property
        Public Property StackTrace As String
            Get
                Return GetValue(StackTraceProperty)
            End Get
            Set(ByVal value As String)
                SetValue(StackTraceProperty, value)
            End Set
        End Property
        Public Property Message As String
            Get
                Return GetValue(MessageProperty)
            End Get
            Set(ByVal value As String)
                SetValue(MessageProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Items are EntityModel objects; SelEntity is a separate property, and nothing here keeps
        ''' it pointing at a member of this collection.
        ''' </summary>
        Public Property Entities As ObservableCollection(Of EntityModel)
            Get
                Return GetValue(EntitiesProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of EntityModel))
                SetValue(EntitiesProperty, value)
            End Set
        End Property
        Public Property SelEntity As EntityModel
            Get
                Return GetValue(SelEntityProperty)
            End Get
            Set(value As EntityModel)
                SetValue(SelEntityProperty, value)
            End Set
        End Property
#End Region

#Region "Contructors"
        ''' <summary>
        ''' Stores the three strings as given, Nothing included, and starts Entities as a new empty
        ''' collection; SelEntity is left as Nothing.
        ''' </summary>
        Sub New(ByVal _desc As String, _msg As String, ByVal _stacktrace As String)
            Description = _desc
            Message = _msg
            StackTrace = _stacktrace
            Entities = New ObservableCollection(Of EntityModel)
        End Sub
#End Region

    End Class
End Namespace
