' WPF value converter that returns the colour name "Black" when its bound flag is True and an
' empty string otherwise.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Converters

Namespace Converters
  Public Class TrueToHighlightConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      If value = True Then
        ' Both results are plain strings. False, or any value not equal to True, gives "".
        Return "Black"
      Else
        Return ""
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
