' WPF value converter that hides an element when its bound string is Nothing or empty and shows it
' otherwise. It is the opposite of EmptyStringToShowConverter.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Converters

Namespace Converters
  Public Class EmptyStringToHideConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim s = CType(value, String)
      ' Collapsed rather than Hidden, so the element takes no layout space. A string of only
      ' spaces still counts as text and stays Visible.
      If String.IsNullOrEmpty(s) Then
        Return Visibility.Collapsed
      Else
        Return Visibility.Visible
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
