' WPF value converters for item templates. Two map an item's type to a Visibility, so a template
' part shows only for sheet models or file models. The other two choose a relative icon path, one
' from a subset's handle and one from a folder's name. All of them work one way only: ConvertBack
' returns Nothing, so bindings through them cannot write back.
Imports System
Imports System.Windows.Data
Imports GarbeRen.Acad.SSM.Models
Imports System.Windows

Namespace Converters

    Public Class IsSheetModelToShowConverter
        Implements IValueConverter


        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Any other value, including Nothing, gives Collapsed rather than Hidden, so the
            ' element takes no layout space.
            If TypeOf (value) Is SheetModel Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Function


        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    Public Class SubsetModelToImagePathConverter
        Implements IValueConverter


        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' CType throws for a value of another type, and Nothing fails at the Handle access, so
            ' this converter must be bound only to SubsetModel items.
            Dim subsetModel As SubsetModel = CType(value, SubsetModel)
            ' An empty or missing handle gets the sheet-set icon; any non-empty handle gets the
            ' subset icon.
            If String.IsNullOrEmpty(subsetModel.Handle) Then
                Return "../Images/16/SheetSet_16.png"
            Else
                Return "../Images/16/Subset_16.png"
            End If
        End Function


        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    Public Class IsFileModelToShowConverter
        Implements IValueConverter


        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf (value) Is GarbeRen.Common.Models.FileModel Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Function


        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    Public Class FolderModelToImagePathConverter
        Implements IValueConverter


        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim folderModel As GarbeRen.Common.Models.FolderModel = CType(value, GarbeRen.Common.Models.FolderModel)
            ' The names are matched exactly and case-sensitively, so "views" falls through to the
            ' default subset icon.
            If folderModel.Name = "Constructs" Then
                Return "../Images/16/Construct_16.bmp"
            ElseIf folderModel.Name = "Views" Then
                Return "../Images/16/View_16.bmp"
            ElseIf folderModel.Name = "Elements" Then
                Return "../Images/16/Element_16.bmp"
            Else
                Return "../Images/16/Subset_16.png"
            End If
        End Function


        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

End Namespace
