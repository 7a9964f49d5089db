Imports System.Globalization
Imports System.Windows.Data
Imports GarbeRen.Common.Models

Namespace Views
    ''' <summary>
    ''' The option-set tree of ucOptionSets: the top level of the grouped root (its groups, then the
    ''' sets left ungrouped). The other bound values only make the binding refresh when the sets,
    ''' groups or grouping change.
    ''' </summary>
    Public Class OptSetTreeConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim root = If(values Is Nothing OrElse values.Length = 0, Nothing, TryCast(values(0), OptSetGroup))
            Return If(root Is Nothing, Nothing, root.Children)
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
