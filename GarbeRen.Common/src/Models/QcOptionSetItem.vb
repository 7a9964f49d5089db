' Extends OptSet with quality-check review fields, each backed by a WPF dependency property so
' bindings see changes. The CLR wrappers only forward to GetValue and SetValue, and GetValue's
' Object result is converted on return. Both constructors run InitQcDefaults after the base
' constructor, so every new item starts as needing review, with no reviewer and no staleness, and
' with ForMaterials turned off.
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Models

    Public Class QcOptionSetItem
        Inherits OptSet
        ''' <summary>
        ''' This property is registered without metadata, so its default is the enum's zero value
        ''' until InitQcDefaults assigns NeedsReview.
        ''' </summary>
        Public Shared StatusProperty As DependencyProperty =
            DependencyProperty.Register("Status", GetType(QcReviewStatus), GetType(QcOptionSetItem))

        Public Property Status As QcReviewStatus
            Get
                Return GetValue(StatusProperty)
            End Get
            Set(ByVal value As QcReviewStatus)
                SetValue(StatusProperty, value)
            End Set
        End Property

        Public Shared ReviewedByProperty As DependencyProperty =
            DependencyProperty.Register("ReviewedBy", GetType(String), GetType(QcOptionSetItem))

        Public Property ReviewedBy As String
            Get
                Return GetValue(ReviewedByProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ReviewedByProperty, value)
            End Set
        End Property

        Public Shared ReviewedDateProperty As DependencyProperty =
            DependencyProperty.Register("ReviewedDate", GetType(DateTime), GetType(QcOptionSetItem))

        Public Property ReviewedDate As DateTime
            Get
                Return GetValue(ReviewedDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetValue(ReviewedDateProperty, value)
            End Set
        End Property

        Public Shared IsStaleProperty As DependencyProperty =
            DependencyProperty.Register("IsStale", GetType(Boolean), GetType(QcOptionSetItem))

        Public Property IsStale As Boolean
            Get
                Return GetValue(IsStaleProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsStaleProperty, value)
            End Set
        End Property

        Private Sub InitQcDefaults()
            ForMaterials = False
            ReviewedBy = String.Empty
            Status = QcReviewStatus.NeedsReview
            ' Date.MinValue serves as the unset review date, because DateTime cannot hold Nothing.
            ReviewedDate = Date.MinValue
            IsStale = False
        End Sub

        Public Sub New()
            InitQcDefaults()
        End Sub

        Public Sub New(ByVal cd As String, ByVal nm As String)
            ' The base constructor receives the code and name first, and the defaults run after
            ' it, so ForMaterials ends up False whatever the base constructor set.
            MyBase.New(cd, nm)
            InitQcDefaults()
        End Sub

    End Class

End Namespace
