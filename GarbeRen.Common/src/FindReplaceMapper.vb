' Converts a find-and-replace pair between DTO and domain form, copying the Find and Replace
' values unchanged in each direction; both methods throw ArgumentNullException on a null argument.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces
Imports GarbeRen.Common.Models

Public Class FindReplaceMapper
    Implements IMapper(Of FindReplace, FindReplaceDto)

    Public Function MapToDomain(dto As FindReplaceDto) As FindReplace Implements IMapper(Of FindReplace, FindReplaceDto).MapToDomain
        If dto Is Nothing Then
            Throw New ArgumentNullException("dto", "DTO object cannot be null.")
        End If

        ' Values are copied as they stand, so Nothing or empty text in the DTO reaches the domain
        ' object without checks.
        Dim result As FindReplace = New FindReplace() With {
            .Find = dto.Find,
            .Replace = dto.Replace
        }

        Return result
    End Function

    Public Function MapToDto(domain As FindReplace) As FindReplaceDto Implements IMapper(Of FindReplace, FindReplaceDto).MapToDto
        If domain Is Nothing Then
            Throw New ArgumentNullException("domain", "Domain object cannot be null.")
        End If

        Dim dto As FindReplaceDto = New FindReplaceDto() With {
            .Find = domain.Find,
            .Replace = domain.Replace
        }

        Return dto
    End Function
End Class
