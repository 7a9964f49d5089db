' Hides a UI element when the bound PropertyOpt's first condition has a rule. It returns Visible
' when there are no conditions or the first Rule is empty or Nothing, and Collapsed otherwise.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports GarbeRen.Acad.Common.Models

Namespace Converters
    Public Class PropertyOptToHideConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim po As PropertyOpt = DirectCast(value, PropertyOpt)
            ' Only Conditions(0) is checked, so rules on later conditions never affect the result.
            ' A Nothing value throws on this line.
            If po.Conditions.Count > 0 Then
                If String.IsNullOrEmpty(po.Conditions(0).Rule) Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Visible
            End If
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
