' Implementers report which AutoCAD Unit they work in, plus a format hint string.
Imports Autodesk.AutoCAD.DatabaseServices
Public Interface IUnitConverter
    ReadOnly Property UnitType As Unit
    ReadOnly Property FormatHint As String
End Interface
