' Multi-binding converter that shows an element only when every bound value is a Boolean True; it
' works one way only, since ConvertBack throws.
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class AllTrueToVisibleConverter
    Implements IMultiValueConverter

    Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length = 0 Then Return Visibility.Collapsed
        ' Any non-Boolean entry, including an unset or disconnected binding value or Nothing,
        ' hides the element; for example {True, True} gives Visible but {True, Nothing} gives
        ' Collapsed, and an empty array also gives Collapsed.
        For Each value In values
            If TypeOf value Is Boolean Then
                If Not CBool(value) Then Return Visibility.Collapsed
            Else
                Return Visibility.Collapsed
            End If
        Next
        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
