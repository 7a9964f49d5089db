' WPF value converter that inverts a Boolean for one-way bindings. ConvertBack returns Nothing
' rather than negating back.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class NegateBooleanConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' True gives False. False, and any value not equal to True, gives True.
            If (value = True) Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
