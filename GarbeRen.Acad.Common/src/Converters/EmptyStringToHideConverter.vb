' Collapses an element when its bound string is null or empty and shows it otherwise. It works in
' one direction only.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data


Namespace Converters
Public Class EmptyStringToHideConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim valueStr = CStr(value)
        ' Whitespace counts as content, so " " stays Visible. A non-string value goes through CStr
        ' first, so 0 becomes "0" and stays Visible.
        If String.IsNullOrEmpty(valueStr) Then Return Visibility.Collapsed
        Return Visibility.Visible
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
