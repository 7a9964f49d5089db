' WPF value converter that turns a count into an enabled flag: True when the bound value is
' greater than zero, otherwise False. ConvertBack returns Nothing.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class CountToEnableConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The comparison is late-bound because value is typed Object.
            If value > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
