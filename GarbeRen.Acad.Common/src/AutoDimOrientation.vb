' Names eight orientations: the four sides front, back, left and right, followed by the four
' corner combinations.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Microsoft.VisualBasic.Interaction
Public Enum AutoDimOrientation
    Front
    Back
    Left
    Right
    FrontLeft
    FrontRight
    BackLeft
    BackRight
End Enum
