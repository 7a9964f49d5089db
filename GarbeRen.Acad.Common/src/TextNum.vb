' Pairs a text string with a numeric value; TextNumComparer orders these by num.
Imports Aec = Autodesk.Aec.DatabaseServices

Public Class TextNum
    Public text As String
    Public num As Double

End Class
