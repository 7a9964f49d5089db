' Formats a rule as a labelled suffix with a leading space, so "X" becomes " (Rule: X)". Nothing
' or an empty string gives "" and no label is shown.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class FormatRuleConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' CType on Object uses VB string conversion, so non-string values are formatted as
            ' text too.
            Dim rule As String = CType(value, String)
            If Not String.IsNullOrEmpty(rule) Then
                Return " (Rule: " & rule & ")"
            Else
                Return ""
            End If

        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
