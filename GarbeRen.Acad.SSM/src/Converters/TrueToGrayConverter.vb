' WPF value converter that gives a light gray background colour when its bound flag is True and a
' transparent brush otherwise.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Converters

Namespace Converters
  Public Class TrueToGrayConverter
    Implements IValueConverter

    ''' <summary>
    ''' If True then convert to gray
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      If value = True Then
        ' The True branch returns the colour as a hex string, while the other branch returns a
        ' Brush object, so the two results differ in type.
        Return "#E6E6E6"
      Else
        Return Brushes.Transparent
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
