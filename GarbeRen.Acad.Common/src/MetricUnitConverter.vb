' Holds a metric unit choice and the matching input hint, both fixed when the object is built. The
' constructor picks the unit, falling back to millimeters, and then works out the hint once. After
' that, both properties just return the stored values.
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Logging

Public Class MetricUnitConverter
    Implements IUnitConverter

    Private ReadOnly _unitType As Unit
    Private ReadOnly _formatHint As String

    Public Sub New(Optional unitType As Unit = 0)

        ' An Undefined argument, which includes a call that omits it, becomes millimeters, so
        ' UnitType is never Undefined.
        If unitType = Unit.Undefined Then
            _unitType = Unit.Millimeters
        Else
            _unitType = unitType
        End If

        _formatHint = GetFormatHint(_unitType)
    End Sub

    ''' <summary>
    ''' Decimeters and any unit not listed fall through to the millimeter text. For example,
    ''' Unit.Decimeters keeps UnitType as Decimeters but gets the millimeter hint.
    ''' </summary>
    Private Function GetFormatHint(unitValue As Unit) As String
        _logger.LogDebug($"{NameOf(MetricUnitConverter)}.{NameOf(GetFormatHint)}")
        If unitValue = Unit.Millimeters Then
            Return "Enter values in integer millimeters without the millimeters symbol."
        ElseIf unitValue = Unit.Centimeters Then
            Return "Enter values in integer centimeters without the centimeters symbol."
        ElseIf unitValue = Unit.Meters Then
            Return "Enter values in integer meters without the meters symbol."
        Else
            Return "Enter values in integer millimeters without the millimeters symbol."
        End If
    End Function

    Public ReadOnly Property FormatHint As String Implements IUnitConverter.FormatHint
        Get
            Return _formatHint
        End Get
    End Property

    Public ReadOnly Property UnitType As Unit Implements IUnitConverter.UnitType
        Get
            Return _unitType
        End Get
    End Property
End Class
