' Shows an element only when a selected flag (first value) is True and a name (second value)
' starts with the text Unit followed by a space; values past the second are ignored.
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class IsSelectedUnitTabToVisibilityConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values.Length < 2 Then Return Visibility.Collapsed

        ' Checked before CBool, which would throw on these placeholder objects while bindings are
        ' still resolving.
        If values(0) Is DependencyProperty.UnsetValue OrElse values(0) Is BindingOperations.DisconnectedSource Then Return Visibility.Collapsed
        Dim isSelected As Boolean = CBool(values(0))
        Dim unitName As String = TryCast(values(1), String)

        ' StartsWith here is case-sensitive, so Unit 3 is visible while unit 3 or Units is not; a
        ' non-String second value becomes Nothing and hides the element.
        If isSelected AndAlso unitName IsNot Nothing AndAlso unitName.StartsWith("Unit ") Then
            Return Visibility.Visible
        End If

        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
