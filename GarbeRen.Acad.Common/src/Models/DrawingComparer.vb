' Treats two DrawingModel objects as equal when their Name values match, ignoring IsChecked. This
' lets Distinct or a HashSet hold one entry per drawing name.
Imports GarbeRen.Acad.Common.Models

Namespace Models
    Public Class DrawingComparer
        Implements IEqualityComparer(Of DrawingModel)

        Public Overloads Function Equals(ByVal x As DrawingModel, ByVal y As DrawingModel) As Boolean Implements IEqualityComparer(Of DrawingModel).Equals
            Return x.Name = y.Name
        End Function

        ''' <summary>
        ''' Hashes Name alone, matching Equals. The object and its Name must not be Nothing.
        ''' </summary>
        Public Overloads Function GetHashCode(ByVal obj As DrawingModel) As Integer Implements IEqualityComparer(Of DrawingModel).GetHashCode
            Return obj.Name.GetHashCode()
        End Function

    End Class
End Namespace
