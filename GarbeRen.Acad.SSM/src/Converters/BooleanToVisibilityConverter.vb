Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
  ''' <summary>
  ''' True shows the element and anything else collapses it. The views use the shared Instance.
  ''' </summary>
  Public Class BooleanToVisibilityConverter
    Implements IValueConverter

    Public Shared ReadOnly Instance As New BooleanToVisibilityConverter()

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      If TypeOf value Is Boolean AndAlso CBool(value) Then Return Visibility.Visible
      Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
