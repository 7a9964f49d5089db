' WPF value converter that inverts a bound flag. ConvertBack returns Nothing, so only the forward
' direction produces a value.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Converters

Namespace Converters
  Public Class NegateBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      ' True gives False. False, and any other value not equal to True, gives True.
      If value = True Then
        Return False
      End If
      Return True
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
