' Holds the full list of option tools together with the current single selection and a collection
' of selected tools. The constructor fills all three, so none of them starts as Nothing, and it
' gives the single selection a recognisable placeholder label.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Models
Public Class OptionToolModel
    Inherits DependencyObject

    Public Property OptionTools As ObservableCollection(Of OptionTool)
        Get
            Return GetValue(OptionToolsProperty)
        End Get
        Set(value As ObservableCollection(Of OptionTool))
            SetValue(OptionToolsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OptionToolsProperty As DependencyProperty = DependencyProperty.Register("OptionTools", GetType(ObservableCollection(Of OptionTool)), GetType(OptionToolModel))
    Public Property SelOptionTool As OptionTool
        Get
            Return GetValue(SelOptionToolProperty)
        End Get
        Set(value As OptionTool)
            SetValue(SelOptionToolProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelOptionToolProperty As DependencyProperty = DependencyProperty.Register("SelOptionTool", GetType(OptionTool), GetType(OptionToolModel))
    Public Property SelOptionTools As ObservableCollection(Of OptionTool)
        Get
            Return GetValue(SelOptionToolsProperty)
        End Get
        Set(value As ObservableCollection(Of OptionTool))
            SetValue(SelOptionToolsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelOptionToolsProperty As DependencyProperty = DependencyProperty.Register("SelOptionTools", GetType(ObservableCollection(Of OptionTool)), GetType(OptionToolModel))
    ''' <summary>
    ''' Registered with no property wrapper, so its value is read and written through GetValue and
    ''' SetValue on this object or through a binding path.
    ''' </summary>
    Public Shared ReadOnly SelOptionToolElementProperty As DependencyProperty = DependencyProperty.Register("SelOptionToolElement", GetType(ElementModel), GetType(OptionToolModel))

    Public Sub New()
        OptionTools = New ObservableCollection(Of OptionTool)
        SelOptionTools = New ObservableCollection(Of OptionTool)
        ' The starting selection is a placeholder from the parameterless OptionTool constructor:
        ' checked, with no elements and Type at its default. It is labelled "No Option Type"
        ' instead of the empty label that constructor gives.
        SelOptionTool = New OptionTool
        SelOptionTool.TypeDisplay = "No Option Type"
    End Sub
End Class
End Namespace
