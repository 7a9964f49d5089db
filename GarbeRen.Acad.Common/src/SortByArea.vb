Public Class SortByArea
    Implements IComparer(Of GarbeRen.Acad.Common.MajorEnt)

    ''' <summary>
    ''' When x ends further right the sign flips: x area 10, y area 4 gives -6, so x sorts first.
    ''' </summary>
    Function Compare(ByVal x As MajorEnt, ByVal y As MajorEnt) As Integer Implements IComparer(Of MajorEnt).Compare
        Dim result As Double
        'x---> area to the right of y
        If x.max.X > y.max.X Then result = y.area - x.area Else result = x.area - y.area

        Return result
    End Function
End Class
