' Two one-way converters map a RulePart.RulePartType value to display settings: one picks a
' foreground brush and the other a minimum width. Both cast the bound value with CType and fall to
' a default branch for any type not listed. Neither reads targetType, parameter or culture, and
' both give Nothing from ConvertBack.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media


Namespace Converters
Public Class PartTypeToColorConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Only CheckBox is set apart, in blue. CheckBoxList, DropList and every other member share
        ' black, so the two explicit Black cases behave exactly like Case Else.
        Select Case CType(value, GarbeRen.Common.Models.RulePart.RulePartType)
            Case GarbeRen.Common.Models.RulePart.RulePartType.CheckBox
                Return Brushes.Blue
            Case GarbeRen.Common.Models.RulePart.RulePartType.CheckBoxList
                Return Brushes.Black
            Case GarbeRen.Common.Models.RulePart.RulePartType.DropList
                Return Brushes.Black
            Case Else
                Return Brushes.Black
        End Select
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class


Public Class PartTypeToMinWidthConverter
    Implements IValueConverter

    ''' <summary>
    ''' Returns a boxed Integer whatever targetType asks for. CheckBox gets 75, CheckBoxList and
    ''' DropList get 50, and any other member gets 25.
    ''' </summary>
    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Select Case CType(value, GarbeRen.Common.Models.RulePart.RulePartType)
            Case GarbeRen.Common.Models.RulePart.RulePartType.CheckBox
                Return 75
            Case GarbeRen.Common.Models.RulePart.RulePartType.CheckBoxList
                Return 50
            Case GarbeRen.Common.Models.RulePart.RulePartType.DropList
                Return 50
            Case Else
                Return 25
        End Select
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
