' Models a polyline option: a polyline with its element, stretch and copy flags, an area and a
' list of conditions. PolyOptCond describes one condition. Each PolyOptCond keeps a reference back
' to its PolyOpt and holds a rule with origin and destination handles stored as strings. Creating
' a condition does not add it to the owner's Conditions, so callers must add it to that collection
' themselves.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
Public Class PolyOpt
    Inherits DependencyObject

    Public Property Polyline As Polyline
        Get
            Return GetValue(PolylineProperty)
        End Get
        Set(value As Polyline)
            SetValue(PolylineProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Holds a reference to the AutoCAD Polyline object itself, not its object id or handle.
    ''' </summary>
    Public Shared PolylineProperty As DependencyProperty = DependencyProperty.Register("Polyline", GetType(Polyline), GetType(PolyOpt))
    Public Property Element As ElementModel
        Get
            Return GetValue(ElementProperty)
        End Get
        Set(value As ElementModel)
            SetValue(ElementProperty, value)
        End Set
    End Property
    Public Shared ElementProperty As DependencyProperty = DependencyProperty.Register("Element", GetType(ElementModel), GetType(PolyOpt))
    Public Property Conditions As ObservableCollection(Of PolyOptCond)
        Get
            Return GetValue(ConditionsProperty)
        End Get
        Set(value As ObservableCollection(Of PolyOptCond))
            SetValue(ConditionsProperty, value)
        End Set
    End Property
    Public Shared ConditionsProperty As DependencyProperty = DependencyProperty.Register("Conditions", GetType(ObservableCollection(Of PolyOptCond)), GetType(PolyOpt))
    ''' <summary>
    ''' Stretch and IsCopy are plain flags that default to False; nothing in this class acts on
    ''' them.
    ''' </summary>
    Public Property Stretch As Boolean
        Get
            Return GetValue(StretchProperty)
        End Get
        Set(value As Boolean)
            SetValue(StretchProperty, value)
        End Set
    End Property
    Public Shared StretchProperty As DependencyProperty = DependencyProperty.Register("Stretch", GetType(Boolean), GetType(PolyOpt))
    Public Property IsCopy As Boolean
        Get
            Return GetValue(IsCopyProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsCopyProperty, value)
        End Set
    End Property
    Public Shared IsCopyProperty As DependencyProperty = DependencyProperty.Register("IsCopy", GetType(Boolean), GetType(PolyOpt))
    ''' <summary>
    ''' Stored value only: it is not computed from Polyline here, and it defaults to 0.
    ''' </summary>
    Public Property Area As Double
        Get
            Return GetValue(AreaProperty)
        End Get
        Set(value As Double)
            SetValue(AreaProperty, value)
        End Set
    End Property
    Public Shared AreaProperty As DependencyProperty = DependencyProperty.Register("Area", GetType(Double), GetType(PolyOpt))

    ''' <summary>
    ''' The condition list is created per instance, because a collection registered as the default
    ''' value would be shared by all PolyOpt objects.
    ''' </summary>
    Public Sub New()
        Me.Conditions = New ObservableCollection(Of PolyOptCond)
    End Sub
End Class

''' <summary>
''' One condition of a PolyOpt. There is no parameterless constructor, so an owner argument must
''' always be passed, though it may be Nothing.
''' </summary>
Public Class PolyOptCond
    Inherits DependencyObject

    Public Property PolyOpt As PolyOpt
        Get
            Return GetValue(PolyOptProperty)
        End Get
        Set(value As PolyOpt)
            SetValue(PolyOptProperty, value)
        End Set
    End Property
    Public Shared PolyOptProperty As DependencyProperty = DependencyProperty.Register("PolyOpt", GetType(PolyOpt), GetType(PolyOptCond))
    Public Property Rule As String
        Get
            Return GetValue(RuleProperty)
        End Get
        Set(value As String)
            SetValue(RuleProperty, value)
        End Set
    End Property
    Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(PolyOptCond))
    ''' <summary>
    ''' OriginHandle and DestinationHandle are kept as handle strings rather than entity objects,
    ''' and they start as Nothing because the constructor does not set them.
    ''' </summary>
    Public Property OriginHandle As String
        Get
            Return GetValue(OriginHandleProperty)
        End Get
        Set(value As String)
            SetValue(OriginHandleProperty, value)
        End Set
    End Property
    Public Shared OriginHandleProperty As DependencyProperty = DependencyProperty.Register("OriginHandle", GetType(String), GetType(PolyOptCond))
    Public Property DestinationHandle As String
        Get
            Return GetValue(DestinationHandleProperty)
        End Get
        Set(value As String)
            SetValue(DestinationHandleProperty, value)
        End Set
    End Property
    Public Shared DestinationHandleProperty As DependencyProperty = DependencyProperty.Register("DestinationHandle", GetType(String), GetType(PolyOptCond))

    ''' <summary>
    ''' r defaults to an empty string, so Rule is not Nothing after construction unless Nothing is
    ''' passed explicitly.
    ''' </summary>
    Public Sub New(po As PolyOpt, Optional r As String = "")
        Me.PolyOpt = po
        Me.Rule = r
    End Sub

End Class
End Namespace
