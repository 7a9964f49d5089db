' WPF value converter that turns a bound count into a Boolean, so an element is enabled only when
' there is at least one item. ConvertBack returns Nothing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Converters

Namespace Converters
  Public Class CountToEnableConverter
    Implements IValueConverter

    ''' <summary>
    ''' If Count > 0 then convert to True
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      ' The Object is compared numerically at run time. A count of 3 gives True, while 0 or a
      ' negative number gives False.
      If value > 0 Then
        Return True
      Else
        Return False
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing 'Back
    End Function
  End Class
End Namespace
