' Builds a full file option from a DTO or back, returning Nothing for Nothing. FileOptMapper
' copies the option's own fields and file model but no conditions, so the following
' LinkFileOptReferences call is what adds them, each pointing back to the new option.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces
Imports GarbeRen.Common.Models

Public Class FileOptFactory
    Public Shared Function CreateFileOpt(dto As FileOptDto) As FileOpt
        If dto Is Nothing Then Return Nothing

        Dim optMapper As IMapper(Of FileOpt, FileOptDto) = New FileOptMapper()
        Dim opt As FileOpt = optMapper.MapToDomain(dto)
        FileOptPostProcessFactory.LinkFileOptReferences(opt, dto)
        Return opt
    End Function

    Public Shared Function CreateFileOptDto(domain As FileOpt) As FileOptDto
        If domain Is Nothing Then Return Nothing

        Dim optMapper As IMapper(Of FileOpt, FileOptDto) = New FileOptMapper()
        Dim optDto As FileOptDto = optMapper.MapToDto(domain)
        FileOptPostProcessFactory.LinkFileOptReferences(optDto, domain)
        Return optDto
    End Function
End Class
