' Reports as a Boolean whether a bound value has text, for one-way binding such as enabling a
' control.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data


Namespace Converters
Public Class EmptyStringToFalseConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim valueStr = CStr(value)
        ' CStr of Nothing gives Nothing, which counts as empty here. A single space is not empty,
        ' so " " yields True.
        If String.IsNullOrEmpty(valueStr) Then Return False
        Return True
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
