' Does the inverse of the hide converter: an element is shown only while its bound string is null
' or empty.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data


Namespace Converters
Public Class EmptyStringToShowConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim valueStr = CStr(value)
        ' Nothing and "" give Visible. Any other text, including a lone space, gives Collapsed.
        If String.IsNullOrEmpty(valueStr) Then Return Visibility.Visible
        Return Visibility.Collapsed
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
