' WPF value converter that reports whether a bound string has content. It returns False for
' Nothing or "" and True for any other text.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Converters

Namespace Converters
  Public Class EmptyStringToFalseConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim s = CType(value, String)
      ' Only Nothing and "" count as empty, so a string of spaces such as "   " gives True.
      If String.IsNullOrEmpty(s) Then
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
