Public Class SortByArea
    Implements IComparer(Of GarbeRen.Acad.Common.MajorEnt)

    ''' <summary>
    ''' Orders by area, smaller first: x area 10, y area 4 gives a positive result, so y sorts first.
    ''' </summary>
    Function Compare(ByVal x As MajorEnt, ByVal y As MajorEnt) As Integer Implements IComparer(Of MajorEnt).Compare
        Dim result As Double
        'x---> area compared with y
        result = x.area - y.area

        Return Math.Sign(result)
    End Function
End Class
