' Shows the total number of error messages in a SolveLog, counting its own list plus the list of
' each of its file logs. The total comes back as a number, or as empty text when there are none.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports GarbeRen.Acad.Common.Models

Namespace Converters
Public Class SolveLogToErrorCountConverter
    Implements IValueConverter


    Private Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return ""

        ' Any value that is not a SolveLog falls through to the empty string, the same result as
        ' Nothing.
        If TypeOf value Is SolveLog Then
            Dim solveLogData As SolveLog = CType(value, SolveLog)
            Dim errorCount As Integer = 0
            errorCount = solveLogData.ErrorMessages.Count
            For Each log In solveLogData.SolveLogFiles
                errorCount += log.ErrorMessages.Count
            Next
            ' Example: 2 top-level errors plus file logs with 1 and 3 errors give 6. A total of 0
            ' returns "", so no count is displayed. The result is an Integer in one case and a
            ' String in the other.
            If errorCount > 0 Then Return errorCount
        End If
        Return ""
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
