''' <summary>
''' Holds a MajorEnt with note text, octothorpe value strings, extents and annotation scale.
''' </summary>
Public Class NoteExtents
    Property majorEnt As MajorEnt
    Property noteText As String
    Property octothorpeValues As List(Of String)
    Property extents As Autodesk.AutoCAD.DatabaseServices.Extents3d
    Property annoScale As Double
End Class
