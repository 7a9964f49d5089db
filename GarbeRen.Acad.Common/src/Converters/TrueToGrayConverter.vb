' Gives a light gray background for True and a transparent one otherwise, for one-way binding.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters
Public Class TrueToGrayConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The True branch returns the color as the text "#E6E6E6", while the other branch returns
        ' a Brush object. The result type therefore depends on the input.
        Return If(value = True, "#E6E6E6", Brushes.Transparent)
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
