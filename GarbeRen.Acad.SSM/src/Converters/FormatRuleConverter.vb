' WPF value converter that formats a rule name as a parenthesised suffix, producing an empty
' string when no rule is set.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
  ''' <summary>
  ''' Format:  (Rule: RuleName)
  '''          RuleName
  ''' </summary>
  Public Class FormatRuleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim s = CType(value, String)
      If Not String.IsNullOrEmpty(s) Then
        ' "Main" becomes " (Rule: Main)", with a leading space so it can follow other text.
        ' Nothing or "" becomes "".
        Return " (Rule: " & s & ")"
      Else
        Return ""
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
