' Equality comparer that treats two ElementModel instances as equal when their Handle values
' match, as Distinct or HashSet would use it.
Namespace Helpers
    Public Class ElementComparer
        Implements IEqualityComparer(Of GarbeRen.Acad.Common.Models.ElementModel)

        ' overrides default comparer (only care about the Handle)
        Public Overloads Function Equals(x As Models.ElementModel, y As Models.ElementModel) As Boolean Implements IEqualityComparer(Of Models.ElementModel).Equals

            ' Equals and GetHashCode both use only Handle, which keeps them consistent. A Nothing
            ' argument throws.
            Return x.Handle = y.Handle

        End Function

        Public Overloads Function GetHashCode(obj As Models.ElementModel) As Integer Implements IEqualityComparer(Of Models.ElementModel).GetHashCode

            Return obj.Handle.GetHashCode

        End Function
    End Class
End Namespace
