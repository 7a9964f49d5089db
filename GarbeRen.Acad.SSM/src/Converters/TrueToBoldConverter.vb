' WPF value converter that bolds text when its bound flag is True and leaves it at normal weight
' otherwise.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Converters

Namespace Converters
  Public Class TrueToBoldConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      ' Only a value equal to True selects Bold. False, or any other value, gives
      ' FontWeights.Normal.
      If value = True Then
        Return FontWeights.Bold
      Else
        Return FontWeights.Normal
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
