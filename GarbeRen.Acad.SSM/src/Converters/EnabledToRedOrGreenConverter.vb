' WPF value converter that maps an enabled flag to one of the predefined shared brushes: red for
' False and green otherwise.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Converters

Namespace Converters
  Public Class EnabledToRedOrGreenConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      ' Only a value that compares equal to False gives red. True, and anything else not equal to
      ' False, gives green.
      If value = False Then
        Return Brushes.Red
      Else
        Return Brushes.Green
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
