' Stores a drawing entity with its planar bounding-box corners at Z 0 and its derived size.
Imports Autodesk.AutoCAD.Geometry

Public Class MajorEnt
    Public Property dwgEntity As Autodesk.AutoCAD.DatabaseServices.Entity
    Public Property min As Point3d
    Public Property max As Point3d
    Public Property width As Double
    Public Property length As Double
    Public Property area As Double

    Public Sub New(dwe As Autodesk.AutoCAD.DatabaseServices.Entity, xMin As Double, yMin As Double, xMax As Double, yMax As Double)
        Me.dwgEntity = dwe
        Me.min = New Point3d(xMin, yMin, 0)
        Me.max = New Point3d(xMax, yMax, 0)
        ' Width is the Y span and length the X span. For example, xMin 0, xMax 10, yMin 0, yMax 4
        ' gives length 10, width 4 and area 40.
        Me.width = yMax - yMin
        Me.length = xMax - xMin
        Me.area = Me.length * Me.width
    End Sub

End Class
