' Renders text extra bold when the bound value equals True and normal otherwise, in one direction
' only.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class TrueToExtraBoldConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The comparison is late-bound because value is Object. Only a value equal to True selects
        ' ExtraBold, and every other value selects Normal.
        Return If(value = True, FontWeights.ExtraBold, FontWeights.Normal)
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
