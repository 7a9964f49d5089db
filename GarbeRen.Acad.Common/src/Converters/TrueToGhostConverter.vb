' WPF value converter that maps a Boolean to a string value. True gives ".4" and any other value
' gives "1". The binding target must convert these strings to its own type.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class TrueToGhostConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The late-bound comparison on Object decides which of the two strings is returned.
            If (value = True) Then
                Return ".4"

            Else
                Return "1"
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
