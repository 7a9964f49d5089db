' Converts a System.Drawing.Color into an opaque WPF SolidColorBrush for one-way binding. The
' source alpha is dropped and replaced with 255, so even a fully transparent input color paints
' solid.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters
Public Class ColorToBrushConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing becomes the default Color, whose channels are all zero, so a missing value
        ' paints opaque black.
        Dim color = If(value IsNot Nothing, CType(value, System.Drawing.Color), New System.Drawing.Color())
        Return New SolidColorBrush(Media.Color.FromArgb(255, color.R, color.G, color.B))
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
