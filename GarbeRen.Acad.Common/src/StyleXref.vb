' Holds a table record ObjectId and name together with source and destination databases.
Imports Autodesk.AutoCAD.DatabaseServices

Public Class StyleXref
    Property tblRecId As ObjectId
    Property name As String
    Property srcDb As Autodesk.AutoCAD.DatabaseServices.Database
    Property destDb As Autodesk.AutoCAD.DatabaseServices.Database

End Class
