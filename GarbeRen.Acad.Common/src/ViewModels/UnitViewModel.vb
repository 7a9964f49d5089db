' Holds a numeric value entered by the user together with the unit and input hint that apply to
' it. At construction it asks UnitConverterFactory for a converter built from the current project
' unit and the given metric unit. It then copies the converter's UnitType and FormatHint into
' bindable dependency properties. The converter is fixed for the object's lifetime, so a later
' change of project unit needs a new instance.
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.UnitUtils
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Common
Imports System.Windows

Namespace ViewModels
Public Class UnitViewModel
    Inherits DependencyObject

    Private ReadOnly converterUnit As IUnitConverter
    ''' <summary>
    ''' No default is registered, so UserInputValue reads 0.0 until it is set.
    ''' </summary>
    Public Shared UserInputValueProperty As DependencyProperty = DependencyProperty.Register("UserInputValue", GetType(Double), GetType(UnitViewModel))
    Public Shared HintProperty As DependencyProperty = DependencyProperty.Register("Hint", GetType(String), GetType(UnitViewModel))
    Public Shared UnitTypeProperty As DependencyProperty = DependencyProperty.Register("UnitType", GetType(Unit), GetType(UnitViewModel))

    Public Property UserInputValue As Double
        Get
            Return CDbl(GetValue(UserInputValueProperty))
        End Get
        Set(value As Double)
            SetValue(UserInputValueProperty, value)
        End Set
    End Property

    Public Property Hint As String
        Get
            Return CStr(GetValue(HintProperty))
        End Get
        Set(value As String)
            SetValue(HintProperty, value)
        End Set
    End Property

    Public Property UnitType As Unit
        Get
            Return CInt(GetValue(UnitTypeProperty))
        End Get
        Set(value As Unit)
            SetValue(UnitTypeProperty, value)
        End Set
    End Property

    Public Sub New(Optional metricUnitType As Unit = 0)
        converterUnit = UnitConverterFactory.CreateConverter(ConverterUnitUtils.GetProjectUnit, metricUnitType)
        UnitType = converterUnit.UnitType
        Hint = converterUnit.FormatHint
    End Sub
End Class
End Namespace
