' WPF value converter that turns a lock flag into a relative image path for a sheet icon.
' Conversion runs one way only.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
  Public Class BooleanToSheetImagePathConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      ' Any value that does not compare equal to True falls through to the plain sheet image,
      ' including False.
      If value = True Then
        Return "../Images/16/SheetLocked_16.png"
      End If
      Return "../Images/16/Sheet_16.png"
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
