' Describes one named property of an AutoCAD entity as WPF dependency properties: a string Value
' plus optional typed forms of it (an ObjectIdModel or an AutoCAD Color), the lists of values a
' user may choose from, and flags for what kind of property it is. Both constructors create the
' two allowed-value collections. Code that reads AllowedValues.Count, such as the SelProperty
' change handler in PropertyOptCond, can therefore rely on a non-Nothing list for objects built
' here. PropertyOpt.FindDuplicate compares Name when deciding whether two conditions match.
Imports Autodesk.AutoCAD.Colors
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Models
    Public Class PropertyModel
        Inherits DependencyObject

#Region "Name"

        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(PropertyModel))

        Public Property Name() As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

#End Region

#Region "Value"

        ''' <summary>
        ''' Value holds the text form of the property. The typed forms below are separate
        ''' properties, and no code here keeps them in sync with it.
        ''' </summary>
        Public Shared ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(String), GetType(PropertyModel))

        Public Property Value() As String
            Get
                Return GetValue(ValueProperty)
            End Get
            Set(value As String)
                SetValue(ValueProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Reference-type properties like this one default to Nothing, and neither constructor
        ''' assigns it.
        ''' </summary>
        Public Shared ValueAsObjectIdModelProperty As DependencyProperty = DependencyProperty.Register("ValueAsObjectIdModel", GetType(ObjectIdModel), GetType(PropertyModel))

        Public Property ValueAsObjectIdModel() As ObjectIdModel
            Get
                Return GetValue(ValueAsObjectIdModelProperty)
            End Get
            Set(value As ObjectIdModel)
                SetValue(ValueAsObjectIdModelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to Nothing. IsColor is a separate flag and is not derived from whether this
        ''' value is set.
        ''' </summary>
        Public Shared ValueAsColorProperty As DependencyProperty = DependencyProperty.Register("ValueAsColor", GetType(Autodesk.AutoCAD.Colors.Color), GetType(PropertyModel))

        Public Property ValueAsColor() As Autodesk.AutoCAD.Colors.Color
            Get
                Return GetValue(ValueAsColorProperty)
            End Get
            Set(value As Autodesk.AutoCAD.Colors.Color)
                SetValue(ValueAsColorProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Choices for object-id valued properties, kept apart from the string choices in
        ''' AllowedValues.
        ''' </summary>
        Public Shared AllowedObjectIdModelsProperty As DependencyProperty = DependencyProperty.Register("AllowedObjectIdModels", GetType(ObservableCollection(Of ObjectIdModel)), GetType(PropertyModel))

        Public Property AllowedObjectIdModels() As ObservableCollection(Of ObjectIdModel)
            Get
                Return GetValue(AllowedObjectIdModelsProperty)
            End Get
            Set(value As ObservableCollection(Of ObjectIdModel))
                SetValue(AllowedObjectIdModelsProperty, value)
            End Set
        End Property

        Public Shared IsDynamicBlockPropertyProperty As DependencyProperty = DependencyProperty.Register("IsDynamicBlockProperty", GetType(Boolean), GetType(PropertyModel))

        Public Property IsDynamicBlockProperty() As Boolean
            Get
                Return CBool(GetValue(IsDynamicBlockPropertyProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsDynamicBlockPropertyProperty, value)
            End Set
        End Property

        Public Shared IsAttributeProperty As DependencyProperty = DependencyProperty.Register("IsAttribute", GetType(Boolean), GetType(PropertyModel))

        Public Property IsAttribute() As Boolean
            Get
                Return CBool(GetValue(IsAttributeProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsAttributeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Neither constructor sets IsObjectId or IsColor, so they stay False.
        ''' IsDynamicBlockProperty and IsAttribute differ because the second constructor sets them.
        ''' </summary>
        Public Shared IsObjectIdProperty As DependencyProperty = DependencyProperty.Register("IsObjectId", GetType(Boolean), GetType(PropertyModel))

        Public Property IsObjectId() As Boolean
            Get
                Return GetValue(IsObjectIdProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsObjectIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When this model becomes a condition's SelProperty, PropertyOptCond.OnSelPropertyChanged
        ''' takes the first entry here as the default OptValue. An empty list gives an empty
        ''' OptValue.
        ''' </summary>
        Public Shared AllowedValuesProperty As DependencyProperty = DependencyProperty.Register("AllowedValues", GetType(ObservableCollection(Of String)), GetType(PropertyModel))

        Public Property AllowedValues() As ObservableCollection(Of String)
            Get
                Return GetValue(AllowedValuesProperty)
            End Get
            Set(value As ObservableCollection(Of String))
                SetValue(AllowedValuesProperty, value)
            End Set
        End Property

        Public Shared IsColorProperty As DependencyProperty = DependencyProperty.Register("IsColor", GetType(Boolean), GetType(PropertyModel))

        Public Property IsColor() As Boolean
            Get
                Return GetValue(IsColorProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsColorProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Sets Name and Value to empty strings rather than leaving them Nothing, so string
        ''' comparisons on a fresh model compare against empty text.
        ''' </summary>
        Public Sub New()
            Name = ""
            Value = ""
            AllowedObjectIdModels = New ObservableCollection(Of ObjectIdModel)
            AllowedValues = New ObservableCollection(Of String)
        End Sub

        ''' <summary>
        ''' Example: New PropertyModel("Layer") gives Name "Layer", Value "", both flags False and
        ''' empty allowed-value lists.
        ''' </summary>
        Public Sub New(_name As String, Optional _value As String = "", Optional _IsDynBlkProp As Boolean = False, Optional _IsAttr As Boolean = False)
            Name = _name
            Value = _value
            IsDynamicBlockProperty = _IsDynBlkProp
            IsAttribute = _IsAttr
            AllowedObjectIdModels = New ObservableCollection(Of ObjectIdModel)
            AllowedValues = New ObservableCollection(Of String)
        End Sub
    End Class
End Namespace
