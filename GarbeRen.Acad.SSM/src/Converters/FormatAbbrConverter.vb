' WPF value converter that appends an abbreviation in parentheses after other text, or adds
' nothing when there is none.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
  ''' <summary>
  ''' Format:  AbbrText
  '''          (AbbrText)
  ''' </summary>
  Public Class FormatAbbrConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim s = CType(value, String)
      If Not String.IsNullOrEmpty(s) Then
        ' The leading space lets the result follow a name directly: "AB" becomes " (AB)". Nothing
        ' or "" becomes "", so no empty brackets appear.
        Return " (" & s & ")"
      Else
        Return ""
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
