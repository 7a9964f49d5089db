' Returns the color name "Black" for True and an empty string otherwise, as text rather than a
' Brush.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class TrueToHighlightConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Both results are Strings, so the value is text whichever branch runs. Any input not
        ' equal to True gives "".
        Return If(value = True, "Black", "")
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
