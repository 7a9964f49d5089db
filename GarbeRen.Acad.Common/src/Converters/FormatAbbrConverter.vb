' Formats an abbreviation as a suffix in parentheses with a leading space, so "mm" becomes "
' (mm)". Nothing or an empty string gives "" so no empty brackets appear.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class FormatAbbrConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' CType on Object uses VB string conversion, so a number such as 5 becomes " (5)".
            Dim abbr As String = CType(value, String)
            If Not String.IsNullOrEmpty(abbr) Then
                Return " (" & abbr & ")"
            Else
                Return ""
            End If

        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
