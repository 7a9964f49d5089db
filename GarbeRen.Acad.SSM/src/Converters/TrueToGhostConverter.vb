' WPF value converter that turns a bound flag into one of two numeric strings: ".4" for True and
' "1" otherwise.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Converters

Namespace Converters
  Public Class TrueToGhostConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      If value = True Then
        ' Both results are strings, not numbers. Any value not equal to True, such as False, gives
        ' "1".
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
