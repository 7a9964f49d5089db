' Copies only a condition's Rule and Name between DTO and domain form. The FileOpt reference is
' left unset in both directions; the post-process factories fill it, so this mapper never follows
' a condition to its option and back.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces
Imports GarbeRen.Common.Models

Public Class FileOptCondMapper
    Implements IMapper(Of FileOptCond, FileOptCondDto)

    Public Function MapToDomain(dto As FileOptCondDto) As FileOptCond Implements IMapper(Of FileOptCond, FileOptCondDto).MapToDomain
        If dto Is Nothing Then
            Throw New ArgumentNullException("dto", "DTO object cannot be null.")
        End If

        Dim result As FileOptCond = New FileOptCond() With {
            .Rule = dto.Rule,
            .Name = dto.Name
        }

        Return result
    End Function

    Public Function MapToDto(domain As FileOptCond) As FileOptCondDto Implements IMapper(Of FileOptCond, FileOptCondDto).MapToDto
        If domain Is Nothing Then
            Throw New ArgumentNullException("domain", "Domain object cannot be null.")
        End If

        Dim dto As FileOptCondDto = New FileOptCondDto() With {
            .Rule = domain.Rule,
            .Name = domain.Name
        }

        Return dto
    End Function
End Class
