' Converts a file option between DTO and domain form: GUID, refresh setting and rule directly,
' plus its file model through a FileModelMapper held in a field. Conditions are not touched here;
' FileOptPostProcessFactory adds them afterwards.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces
Imports GarbeRen.Common.Models

Public Class FileOptMapper
    Implements IMapper(Of FileOpt, FileOptDto)

    Private ReadOnly modelMapper As IMapper(Of FileModel, FileModelDto) =
        New FileModelMapper()

    Public Function MapToDomain(dto As FileOptDto) As FileOpt Implements IMapper(Of FileOpt, FileOptDto).MapToDomain
        If dto Is Nothing Then
            Throw New ArgumentNullException("dto", "DTO object cannot be null.")
        End If

        Dim result As FileOpt = New FileOpt(Nothing) With {
            .GUID = dto.GUID,
            .RefreshOverrideSetting = dto.RefreshOverrideSetting,
            .Rule = dto.Rule
        }

        ' A Nothing FileModel on the source is not mapped, leaving the target's FileModel as its
        ' new object starts; the same holds in MapToDto.
        If dto.FileModel IsNot Nothing Then
            result.FileModel = modelMapper.MapToDomain(dto.FileModel)
        End If

        Return result
    End Function

    Public Function MapToDto(domain As FileOpt) As FileOptDto Implements IMapper(Of FileOpt, FileOptDto).MapToDto
        If domain Is Nothing Then
            Throw New ArgumentNullException("domain", "Domain object cannot be null.")
        End If

        Dim dto As FileOptDto = New FileOptDto() With {
            .GUID = domain.GUID,
            .RefreshOverrideSetting = domain.RefreshOverrideSetting,
            .Rule = domain.Rule
        }

        If domain.FileModel IsNot Nothing Then
            dto.FileModel = modelMapper.MapToDto(domain.FileModel)
        End If

        Return dto
    End Function
End Class
