' WPF value converter that colours an item by whether it has a handle string: red when the handle
' is Nothing or empty, blue when it has any text.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Converters

Namespace Converters
  Public Class HandleToColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim s = CType(value, String)
      ' Only Nothing or "" counts as missing. A handle made of spaces is still text and yields
      ' blue.
      If String.IsNullOrEmpty(s) Then
        Return Brushes.Red
      Else
        Return Brushes.Blue
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
