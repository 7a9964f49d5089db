''' <summary>
''' Identifies the server kind: AutoCAD as 1, Revit as 2.
''' </summary>
Public Enum ServerType
    AutoCAD = 1
    Revit = 2
End Enum
