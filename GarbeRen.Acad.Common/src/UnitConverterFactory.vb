' Chooses an IUnitConverter from a DisplayUnit value; metricUnitType is only passed on in the
' METRIC case.
Imports Autodesk.AutoCAD.DatabaseServices

Public Class UnitConverterFactory
    Public Shared Function CreateConverter(unitId As Enums.DisplayUnit, Optional metricUnitType As Unit = 0) As IUnitConverter

        If unitId = Enums.DisplayUnit.IMPERIAL Then
            Return New ImperialUnitConverter()
        ElseIf unitId = Enums.DisplayUnit.METRIC Then
            Return New MetricUnitConverter(metricUnitType)
        Else
            Return New ImperialUnitConverter()
        End If
    End Function
End Class
