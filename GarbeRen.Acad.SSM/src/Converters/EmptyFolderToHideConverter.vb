' WPF value converter that collapses an element when the bound FolderModel has no files and shows
' it otherwise. Conversion is one way.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Converters
Imports GarbeRen.Common.Models

Namespace Converters
  Public Class EmptyFolderToHideConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      ' The value must be a non-null FolderModel, because its Files collection is read directly.
      Dim ss = CType(value, FolderModel)
      ' A folder with 0 files gives Collapsed, which also removes the element from layout. A
      ' folder with 1 or more files gives Visible.
      If ss.Files.Count < 1 Then
        Return Visibility.Collapsed
      Else
        Return Visibility.Visible
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class
End Namespace
