' Hides a folder entry in the view when the folder holds neither files nor subfolders. Binding is
' one-way only, since ConvertBack yields Nothing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data


Namespace Converters
Public Class EmptyFolderToHideConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim folder = DirectCast(value, GarbeRen.Common.Models.FolderModel)
        ' Both counts must be zero to collapse the entry. A folder with one file and no
        ' subfolders, or the reverse, stays visible. The bound value must be a FolderModel.
        If folder.Files.Count < 1 AndAlso folder.Folders.Count < 1 Then Return Visibility.Collapsed
        Return Visibility.Visible
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
