' WPF value converter that gives a minimum width for a rule part from its RulePartType, so Decimal
' parts get the most room.
Imports System.Globalization
Imports System.Windows.Data
Imports GarbeRen.Common.Models.RulePart

Namespace Converters
  Public Class PartTypeToMinWidthConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim s = CType(CType(value, RulePartType), RulePartType)
      If s = RulePartType.Decimal Then
        ' Decimal gives 75, FixedText and UserEntry give 50, and any other type gives 25. The
        ' numbers are returned as boxed Integers.
        Return 75
      ElseIf s = RulePartType.FixedText Then
        Return 50
      ElseIf s = RulePartType.UserEntry Then
        Return 50
      Else
        Return 25
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
