' WPF value converter that shows an element only while its bound string is Nothing or empty,
' mirroring EmptyStringToHideConverter.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Converters

Namespace Converters
  Public Class EmptyStringToShowConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim s = CType(value, String)
      ' "" or Nothing gives Visible. Any text, for example "A1", gives Collapsed, which also
      ' removes the element from layout.
      If String.IsNullOrEmpty(s) Then
        Return Visibility.Visible
      Else
        Return Visibility.Collapsed
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
