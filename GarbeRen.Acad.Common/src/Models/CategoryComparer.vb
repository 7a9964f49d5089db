' Treats two CategoryModel objects as equal when their Name values match, ignoring IsChecked. This
' lets Distinct or a HashSet hold one entry per category name.
Imports GarbeRen.Acad.Common.Models

Namespace Models
    Public Class CategoryComparer
        Implements IEqualityComparer(Of CategoryModel)

        Public Overloads Function Equals(ByVal x As CategoryModel, ByVal y As CategoryModel) As Boolean Implements IEqualityComparer(Of CategoryModel).Equals
            Return x.Name = y.Name
        End Function

        ''' <summary>
        ''' Hashes Name alone, matching Equals. The object and its Name must not be Nothing.
        ''' </summary>
        Public Overloads Function GetHashCode(ByVal obj As CategoryModel) As Integer Implements IEqualityComparer(Of CategoryModel).GetHashCode
            Return obj.Name.GetHashCode()
        End Function

    End Class
End Namespace
