' WPF value converter that renders text extra bold when its bound flag is True and at normal
' weight otherwise.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Converters

Namespace Converters
  Public Class TrueToExtraBoldConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      ' ExtraBold is heavier than the Bold used by TrueToBoldConverter. False, or any value not
      ' equal to True, gives Normal.
      If value = True Then
        Return FontWeights.ExtraBold
      Else
        Return FontWeights.Normal
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
