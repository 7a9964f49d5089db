' WPF value converter that picks a text brush for a rule part from its RulePartType. Decimal parts
' are blue and all other types are black.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports GarbeRen.Common.Models.RulePart

Namespace Converters
  Public Class PartTypeToColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      ' The bound value must convert to RulePartType, and the enum is then compared by value.
      Dim s = CType(CType(value, RulePartType), RulePartType)
      If s = RulePartType.Decimal Then
        Return Brushes.Blue
      ElseIf s = RulePartType.FixedText Then
        Return Brushes.Black
      ElseIf s = RulePartType.UserEntry Then
        Return Brushes.Black
      Else
        Return Brushes.Black
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
