Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Globalization

Namespace Converters
    Public Class OutOfDateToRedOrGreenConverter
        Implements IValueConverter

        ''' <summary>
        ''' For example, a bound True gives Brushes.Red and False gives Brushes.Green; targetType,
        ''' parameter and culture play no part.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Red when value is True, otherwise green. This is the reverse of
            ' EnabledToRedOrGreenConverter.
            If (value = True) Then
                Return Brushes.Red
            Else
                Return Brushes.Green
            End If

        End Function

        ''' <summary>
        ''' Converting a brush back to a flag is not supported, so the arguments are ignored and the
        ''' result is always Nothing.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
