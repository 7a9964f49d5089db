' Converts a file model between DTO and domain form; only FilePath crosses the boundary, in both
' directions.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces
Imports GarbeRen.Common.Models

Public Class FileModelMapper
    Implements IMapper(Of FileModel, FileModelDto)

    Public Function MapToDomain(dto As FileModelDto) As FileModel Implements IMapper(Of FileModel, FileModelDto).MapToDomain
        If dto Is Nothing Then
            Throw New ArgumentNullException("dto", "DTO object cannot be null.")
        End If

        ' FileOptMapper calls this only when the source FileModel is not Nothing, so the null
        ' check here matters for direct callers.
        Dim result As FileModel = New FileModel() With {
            .FilePath = dto.FilePath
        }

        Return result
    End Function

    Public Function MapToDto(domain As FileModel) As FileModelDto Implements IMapper(Of FileModel, FileModelDto).MapToDto
        If domain Is Nothing Then
            Throw New ArgumentNullException("domain", "Domain object cannot be null.")
        End If

        Dim dto As FileModelDto = New FileModelDto() With {
            .FilePath = domain.FilePath
        }

        Return dto
    End Function
End Class
