' Orders TextNum items by num, ascending. Each Double is converted to Decimal first, and that
' conversion throws for NaN or out-of-range values.
Imports Aec = Autodesk.Aec.DatabaseServices

Public Class TextNumComparer
    Implements IComparer(Of TextNum)
    Public Function Compare(x As TextNum, y As TextNum) As Integer Implements IComparer(Of TextNum).Compare

        Return Decimal.Compare(x.num, y.num)

    End Function
End Class
