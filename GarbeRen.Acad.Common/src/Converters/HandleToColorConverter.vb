' Colors an element by whether a handle string is present: red when null or empty, blue otherwise,
' using the shared Brushes instances.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media


Namespace Converters
Public Class HandleToColorConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim valueStr = CStr(value)
        ' Only emptiness is tested. The text is not checked to be a valid handle, so any non-empty
        ' string, even "x", gives blue.
        If String.IsNullOrEmpty(valueStr) Then Return Brushes.Red
        Return Brushes.Blue
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
