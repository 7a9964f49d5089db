Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports GarbeRen.Acad.Common.Models

Namespace Converters
    Public Class PropertyOptToShowConverter
        Implements IValueConverter

        ''' <summary>
        ''' Visible only when the first condition has a Rule. Conditions past index 0 are ignored,
        ''' and PropertyOptToHideConverter returns the opposite.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' value must be a PropertyOpt, because DirectCast performs no conversion and any other
            ' type throws InvalidCastException.
            Dim po As PropertyOpt = DirectCast(value, PropertyOpt)
            ' A PropertyOpt with no conditions is treated like one whose first Rule is empty.
            If po.Conditions.Count > 0 Then
                ' IsNullOrEmpty treats Nothing and "" alike. For example, Rules "" then "x" give
                ' Collapsed, since only index 0 is read.
                If String.IsNullOrEmpty(po.Conditions(0).Rule) Then
                    ' Collapsed also frees the layout space, unlike Hidden.
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
