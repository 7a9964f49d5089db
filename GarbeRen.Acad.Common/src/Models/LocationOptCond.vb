' Describes one condition of a LocationOpt: a Rule string, plus origin and destination handles
' kept as strings, and a reference back to the owning LocationOpt. The constructor requires the
' owner and takes the rule optionally, while both handles stay Nothing until assigned.
Imports System.Windows

Namespace Models
    Public Class LocationOptCond
        Inherits DependencyObject

#Region "Dependency Properites"
        ''' <summary>
        ''' Holding the owner as a dependency property lets a bound view reach the parent option
        ''' from a condition; the constructor sets the reference, but the setter still allows it to
        ''' change later.
        ''' </summary>
        Public Shared LocationOptProperty As DependencyProperty = DependencyProperty.Register(NameOf(LocationOpt), GetType(LocationOpt), GetType(LocationOptCond))
        Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register(NameOf(Rule), GetType(String), GetType(LocationOptCond))
        Public Shared OriginHandleProperty As DependencyProperty = DependencyProperty.Register(NameOf(OriginHandle), GetType(String), GetType(LocationOptCond))
        Public Shared DestinationHandleProperty As DependencyProperty = DependencyProperty.Register(NameOf(DestinationHandle), GetType(String), GetType(LocationOptCond))
#End Region

#Region "Public Properties"
        Public Property LocationOpt As LocationOpt
            Get
                Return GetValue(LocationOptProperty)
            End Get
            Set(ByVal value As LocationOpt)
                SetValue(LocationOptProperty, value)
            End Set
        End Property
        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(ByVal value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property
        Public Property OriginHandle As String
            Get
                Return GetValue(OriginHandleProperty)
            End Get
            Set(ByVal value As String)
                SetValue(OriginHandleProperty, value)
            End Set
        End Property
        Public Property DestinationHandle As String
            Get
                Return GetValue(DestinationHandleProperty)
            End Get
            Set(ByVal value As String)
                SetValue(DestinationHandleProperty, value)
            End Set
        End Property
#End Region

#Region "Contructors"
        ''' <summary>
        ''' Passing no rule gives an empty string, not Nothing; olo is stored without a check, so it
        ''' may itself be Nothing.
        ''' </summary>
        Public Sub New(ByVal olo As LocationOpt, Optional r As String = "")
            Me.LocationOpt = olo
            Rule = r
        End Sub
#End Region

    End Class
End Namespace
