' Holds the review state for one AutoCAD polyline as WPF dependency properties, so a bound view is
' notified whenever any value changes. The constructor stores the polyline with its PolyOpt,
' creates two empty entity collections and clears the RuleSolve and Previewed flags. Callers fill
' the collections and set the flags afterwards. Because the class is a DependencyObject, its
' values should be read and written on the thread that created it.
Imports System
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
    Public Class PolyReview
        Inherits DependencyObject

#Region "Polyline"

        ''' <summary>
        ''' Registered with no metadata, so the value is Nothing until the constructor assigns it,
        ''' and no change callback runs when it is set.
        ''' </summary>
        Public Shared PolylineProperty As DependencyProperty = DependencyProperty.Register("Polyline", GetType(Polyline), GetType(PolyReview))

        Public Property Polyline() As Polyline
            Get
                Return GetValue(PolylineProperty)
            End Get
            Set(value As Polyline)
                SetValue(PolylineProperty, value)
            End Set
        End Property

#End Region

#Region "PolyOption"

        Public Shared PolyOptionProperty As DependencyProperty = DependencyProperty.Register("PolyOption", GetType(PolyOpt), GetType(PolyReview))

        Public Property PolyOption() As PolyOpt
            Get
                Return GetValue(PolyOptionProperty)
            End Get
            Set(value As PolyOpt)
                SetValue(PolyOptionProperty, value)
            End Set
        End Property

#End Region

#Region "ListEntityMove"

        ''' <summary>
        ''' ObservableCollection raises its own add and remove events, so a bound list updates
        ''' without this property being reassigned. Assigning a whole new collection raises a
        ''' property change instead.
        ''' </summary>
        Public Shared ListEntityMoveProperty As DependencyProperty = DependencyProperty.Register("ListEntityMove", GetType(ObservableCollection(Of Entity)), GetType(PolyReview))

        Public Property ListEntityMove() As ObservableCollection(Of Entity)
            Get
                Return GetValue(ListEntityMoveProperty)
            End Get
            Set(value As ObservableCollection(Of Entity))
                SetValue(ListEntityMoveProperty, value)
            End Set
        End Property

#End Region

#Region "ListEntityNotMove"

        ''' <summary>
        ''' Kept separate from ListEntityMove. Both start empty, and nothing in this class moves
        ''' entities between them.
        ''' </summary>
        Public Shared ListEntityNotMoveProperty As DependencyProperty = DependencyProperty.Register("ListEntityNotMove", GetType(ObservableCollection(Of Entity)), GetType(PolyReview))

        Public Property ListEntityNotMove() As ObservableCollection(Of Entity)
            Get
                Return GetValue(ListEntityNotMoveProperty)
            End Get
            Set(value As ObservableCollection(Of Entity))
                SetValue(ListEntityNotMoveProperty, value)
            End Set
        End Property

#End Region

#Region "RuleSolve"

        ''' <summary>
        ''' Boolean properties registered without metadata default to False. The getters convert the
        ''' boxed Object returned by GetValue with CBool.
        ''' </summary>
        Public Shared RuleSolveProperty As DependencyProperty = DependencyProperty.Register("RuleSolve", GetType(Boolean), GetType(PolyReview))

        Public Property RuleSolve() As Boolean
            Get
                Return CBool(GetValue(RuleSolveProperty))
            End Get
            Set(value As Boolean)
                SetValue(RuleSolveProperty, value)
            End Set
        End Property

#End Region

#Region "Previewed"

        Public Shared PreviewedProperty As DependencyProperty = DependencyProperty.Register("Previewed", GetType(Boolean), GetType(PolyReview))

        Public Property Previewed() As Boolean
            Get
                Return CBool(GetValue(PreviewedProperty))
            End Get
            Set(value As Boolean)
                SetValue(PreviewedProperty, value)
            End Set
        End Property

#End Region

#Region "IsCopy"

        ''' <summary>
        ''' The constructor does not set IsCopy, so it keeps the default False until a caller sets
        ''' it.
        ''' </summary>
        Public Shared IsCopyProperty As DependencyProperty = DependencyProperty.Register("IsCopy", GetType(Boolean), GetType(PolyReview))

        Public Property IsCopy() As Boolean
            Get
                Return CBool(GetValue(IsCopyProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsCopyProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' PolyOption is assigned before Polyline. Neither has a change callback, so the order has
        ''' no side effects.
        ''' </summary>
        Public Sub New(pl As Polyline, polyOpt As PolyOpt)
            PolyOption = polyOpt
            Polyline = pl
            ListEntityNotMove = New ObservableCollection(Of Entity)
            ListEntityMove = New ObservableCollection(Of Entity)
            RuleSolve = False
            Previewed = False
        End Sub
    End Class
End Namespace
