''' <summary>
''' Marks a Revit project as a Source project (1) or a MasterSet (2).
''' </summary>
Public Enum RevitProjectType
    Source = 1
    MasterSet = 2
End Enum
