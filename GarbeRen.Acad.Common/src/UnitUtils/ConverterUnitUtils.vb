' Converts lengths between inches or feet, the values shown in the UI, and the active drawing's
' INSUNITS. It also decides whether a project is metric or imperial. Display conversions take the
' DisplayUnit and the Unit as arguments. The drawing-unit conversions read INSUNITS from the
' active document on each call. The feet functions scale by 12 and then reuse the inch functions.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Logging

Namespace UnitUtils
    Public Module ConverterUnitUtils

        ''' <summary>
        ''' Get Project Unit
        ''' </summary>
        Public Function GetProjectUnit() As Enums.DisplayUnit
            _logger.LogDebug($"{NameOf(ConverterUnitUtils)}.{NameOf(GetProjectUnit)}")
            ' In the MEASUREMENT system variable, 1 means metric; 0 or any other value is treated
            ' as imperial.
            Dim systemSetting As Integer = CInt(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("MEASUREMENT"))
            If systemSetting = 1 Then Return Enums.DisplayUnit.METRIC
            Return Enums.DisplayUnit.IMPERIAL
        End Function

        ''' <summary>
        ''' Decides from the document's INSUNITS rather than MEASUREMENT. Only millimeters,
        ''' centimeters, meters and decimeters count as metric; unitless, inches, feet and all other
        ''' units give IMPERIAL.
        ''' </summary>
        Public Function GetProjectUnit(doc As Document) As Enums.DisplayUnit
            _logger.LogDebug($"{NameOf(ConverterUnitUtils)}.{NameOf(GetProjectUnit)}")
            Dim drawingUnit As UnitsValue = GetDrawingUnitsValue(doc)
            Select Case drawingUnit
                Case UnitsValue.Millimeters,
                     UnitsValue.Centimeters,
                     UnitsValue.Meters,
                     UnitsValue.Decimeters
                    Return Enums.DisplayUnit.METRIC
                Case Else
                    Return Enums.DisplayUnit.IMPERIAL
            End Select
        End Function

        ''' <summary>
        ''' Get drawing unit value (inches, millimeters etc.)
        ''' </summary>
        Public Function GetDrawingUnitsValue(Optional doc As Document = Nothing) As UnitsValue
            _logger.LogDebug($"{NameOf(ConverterUnitUtils)}.{NameOf(GetDrawingUnitsValue)}")
            ' The active document is the default. If doc is Nothing and no document is open,
            ' currentDoc is Nothing and reading .Database throws.
            Dim currentDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing Then
                currentDoc = doc
            End If
            Dim acDb As Database = currentDoc.Database
            Return acDb.Insunits
        End Function

        Public Function FromInchesToDisplayValue(inchesValue As Double, ByVal unitProject As Enums.DisplayUnit, unitType As Unit) As Double
            _logger.LogDebug($"{NameOf(ConverterUnitUtils)}.{NameOf(FromInchesToDisplayValue)}")
            ' Metric results are rounded to whole numbers with Math.Round, which rounds halves to
            ' even. For example, 10 in gives 254 mm, 25 cm (25.4) or 0 m (0.254).
            If unitProject = Enums.DisplayUnit.METRIC Then
                If unitType = Unit.Millimeters Then
                    Return Math.Round(inchesValue * 25.4)
                ElseIf unitType = Unit.Centimeters Then
                    Return Math.Round((inchesValue * 25.4) / 10)
                ElseIf unitType = Unit.Decimeters Then
                    Return Math.Round((inchesValue * 25.4) / 100)
                ElseIf unitType = Unit.Meters Then
                    Return Math.Round((inchesValue * 25.4) / 1000)
                End If
            Else
                Return inchesValue
            End If
            ' Reached only in metric mode with a Unit other than the four handled; the value comes
            ' back unconverted.
            Return inchesValue
        End Function

        Public Function FromDisplayToInchesValue(displayValue As Double, ByVal unitProject As Enums.DisplayUnit, unitType As Unit) As Double
            _logger.LogDebug($"{NameOf(ConverterUnitUtils)}.{NameOf(FromDisplayToInchesValue)}")
            ' The inverse of FromInchesToDisplayValue, but without rounding. For example, 254 mm
            ' gives 10 in, and 3 m gives 3000/25.4 ≈ 118.11 in.
            If unitProject = Enums.DisplayUnit.METRIC Then
                If unitType = Unit.Millimeters Then
                    Return displayValue / 25.4
                ElseIf unitType = Unit.Centimeters Then
                    Return (displayValue * 10) / 25.4
                ElseIf unitType = Unit.Decimeters Then
                    Return (displayValue * 100) / 25.4
                ElseIf unitType = Unit.Meters Then
                    Return (displayValue * 1000) / 25.4
                End If
            Else
                Return displayValue
            End If
            ' As above, an unhandled Unit in metric mode returns the input unchanged.
            Return displayValue
        End Function

        Public Function FromFeetToDisplayValue(feetValue As Double, ByVal unitProject As Enums.DisplayUnit, unitType As Unit) As Double
            _logger.LogDebug($"{NameOf(ConverterUnitUtils)}.{NameOf(FromFeetToDisplayValue)}")
            If unitProject = Enums.DisplayUnit.METRIC Then
                ' The feet are first turned into inches. For example, 1 ft becomes 12 in, which
                ' gives 304.8 mm and rounds to 305.
                Return FromInchesToDisplayValue(feetValue * 12, unitProject, unitType)
            Else
                Return feetValue
            End If
        End Function

        Public Function FromDisplayToFeetValue(displayValue As Double, ByVal unitProject As Enums.DisplayUnit, unitType As Unit) As Double
            _logger.LogDebug($"{NameOf(ConverterUnitUtils)}.{NameOf(FromDisplayToFeetValue)}")
            If unitProject = Enums.DisplayUnit.METRIC Then
                ' Dividing by 12 before the inch conversion gives feet. For example, 304.8 mm
                ' becomes 25.4, which becomes 1 ft.
                Return FromDisplayToInchesValue(displayValue / 12, unitProject, unitType)
            Else
                Return displayValue
            End If
        End Function

        ''' <summary>
        ''' Uses the active document's INSUNITS and does no rounding. For example, 1 ft gives 304.8
        ''' in a millimeter drawing. Feet, unitless and unlisted units return the value unchanged.
        ''' </summary>
        Public Function FromFeetToDrawingUnitsValue(feetValue As Double) As Double
            _logger.LogDebug($"{NameOf(ConverterUnitUtils)}.{NameOf(FromFeetToDrawingUnitsValue)}")
            Dim drawingUnit As UnitsValue = GetDrawingUnitsValue(Nothing)
            If drawingUnit = UnitsValue.Millimeters Then
                Return feetValue * 304.8
            ElseIf drawingUnit = UnitsValue.Centimeters Then
                Return feetValue * 30.48
            ElseIf drawingUnit = UnitsValue.Decimeters Then
                Return feetValue * 3.048
            ElseIf drawingUnit = UnitsValue.Meters Then
                Return feetValue * 0.3048
            ElseIf drawingUnit = UnitsValue.Inches Then
                Return feetValue * 12
            Else
                Return feetValue
            End If
        End Function

        ''' <summary>
        ''' Scales inches to the active drawing's INSUNITS. For example, 18 in gives 1.5 in a feet
        ''' drawing and 457.2 in a millimeter drawing. Inches and unlisted units return the value
        ''' unchanged.
        ''' </summary>
        Public Function FromInchesToDrawingUnitsValue(inchesValue As Double) As Double
            _logger.LogDebug($"{NameOf(ConverterUnitUtils)}.{NameOf(FromInchesToDrawingUnitsValue)}")
            Dim drawingUnit As UnitsValue = GetDrawingUnitsValue(Nothing)
            If drawingUnit = UnitsValue.Millimeters Then
                Return inchesValue * 25.4
            ElseIf drawingUnit = UnitsValue.Centimeters Then
                Return inchesValue * 2.54
            ElseIf drawingUnit = UnitsValue.Decimeters Then
                Return inchesValue * 0.254
            ElseIf drawingUnit = UnitsValue.Meters Then
                Return inchesValue * 0.0254
            ElseIf drawingUnit = UnitsValue.Feet Then
                Return inchesValue / 12
            Else
                Return inchesValue
            End If
        End Function

    End Module

End Namespace
