''' <summary>
''' Both functions return the same hard-coded values on every call.
''' </summary>
Public Class Matter
    Public Function DateOpened() As Date
        Return New Date(2003, 1, 2)
    End Function
    Public Function UnpaidBill() As Double
        Return 123456.78
    End Function
End Class
