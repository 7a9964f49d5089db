' One condition in a PropertyOpt: a selected PropertyModel, a rule string and the value to test,
' with typed variants of that value. Selecting a different property through SelProperty triggers
' OnSelPropertyChanged. That handler replaces OptValue with the first allowed value of the new
' property, unless the owning option's IsLoading flag is set. PropertyOpt.FindDuplicate compares
' the Rule, SelProperty.Name and OptValue of these conditions.
Imports Autodesk.AutoCAD.Colors
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
    Public Class PropertyOptCond
        Inherits DependencyObject

        ''' <summary>
        ''' Back-reference to the owning option. OnSelPropertyChanged reads its IsLoading flag, so
        ''' it has to be set before SelProperty changes.
        ''' </summary>
        Public Shared PropertyOptProperty As DependencyProperty = DependencyProperty.Register("PropertyOpt", GetType(PropertyOpt), GetType(PropertyOptCond))

        Public Property PropertyOpt() As PropertyOpt
            Get
                Return GetValue(PropertyOptProperty)
            End Get
            Set(po As PropertyOpt)
                SetValue(PropertyOptProperty, po)
            End Set
        End Property

        Public Shared SelPropertyProperty As DependencyProperty = DependencyProperty.Register("SelProperty", GetType(PropertyModel), GetType(PropertyOptCond), New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf OnSelPropertyChanged)))

        Public Property SelProperty() As PropertyModel
            Get
                Return GetValue(SelPropertyProperty)
            End Get
            Set(pm As PropertyModel)
                SetValue(SelPropertyProperty, pm)
            End Set
        End Property

        ''' <summary>
        ''' Example: switching SelProperty to a model whose AllowedValues are ["A", "B"] sets
        ''' OptValue to "A". A model with no allowed values, or Nothing, leaves OptValue as "".
        ''' </summary>
        Private Shared Sub OnSelPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim propertyOptCondition As PropertyOptCond = CType(d, PropertyOptCond)
            If propertyOptCondition.PropertyOpt.IsLoading Then
                Return
            End If
            ' Cleared first, so the old property's value never survives the switch, whichever
            ' branch runs below.
            propertyOptCondition.OptValue = ""
            If propertyOptCondition.SelProperty IsNot Nothing AndAlso propertyOptCondition.SelProperty.AllowedValues.Count > 0 Then
                propertyOptCondition.OptValue = propertyOptCondition.SelProperty.AllowedValues(0)
            Else
                propertyOptCondition.OptValue = ""
            End If
        End Sub

        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(p As String)
                SetValue(RuleProperty, p)
            End Set
        End Property

        Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(PropertyOptCond))

        Public Property OptValue As String
            Get
                Return GetValue(OptValueProperty)
            End Get
            Set(p As String)
                SetValue(OptValueProperty, p)
            End Set
        End Property

        Public Shared OptValueProperty As DependencyProperty = DependencyProperty.Register("OptValue", GetType(String), GetType(PropertyOptCond))

        Public Shared OptValueAsObjectIdModelProperty As DependencyProperty = DependencyProperty.Register("OptValueAsObjectIdModel", GetType(ObjectIdModel), GetType(PropertyOptCond))

        Public Property OptValueAsObjectIdModel() As ObjectIdModel
            Get
                Return GetValue(OptValueAsObjectIdModelProperty)
            End Get
            Set(value As ObjectIdModel)
                SetValue(OptValueAsObjectIdModelProperty, value)
            End Set
        End Property

        Public Shared OptValueAsColorProperty As DependencyProperty = DependencyProperty.Register("OptValueAsColor", GetType(Autodesk.AutoCAD.Colors.Color), GetType(PropertyOptCond))

        Public Property OptValueAsColor() As Autodesk.AutoCAD.Colors.Color
            Get
                Return GetValue(OptValueAsColorProperty)
            End Get
            Set(value As Autodesk.AutoCAD.Colors.Color)
                SetValue(OptValueAsColorProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PropertyOpt is assigned first because setting SelProperty fires OnSelPropertyChanged,
        ''' which reads PropertyOpt.IsLoading. The new empty PropertyModel has no allowed values, so
        ''' the callback leaves OptValue empty before it is set again below.
        ''' </summary>
        Public Sub New(po As PropertyOpt, Optional r As String = "")
            PropertyOpt = po
            SelProperty = New PropertyModel
            OptValue = ""
            Rule = r
        End Sub
    End Class
End Namespace
