' WPF value converter that hides a SubsetModel entry when it holds neither sheets nor nested
' subsets. Conversion is one way.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports GarbeRen.Acad.SSM.Models

Namespace Converters
  Public Class EmptySubsetToHideConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim ss = CType(value, SubsetModel)
      ' Both counts must be zero to collapse, so a subset with 0 sheets but 2 child subsets stays
      ' Visible. The value must be a non-null SubsetModel.
      If ss.Sheets.Count < 1 AndAlso ss.Subsets.Count < 1 Then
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
