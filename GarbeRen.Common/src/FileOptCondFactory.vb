' Builds a full file option condition in two steps: the mapper copies the condition's own fields,
' then FileOptCondPostProcessFactory attaches its FileOpt and that option's conditions. Unlike the
' mappers, a Nothing input returns Nothing instead of throwing.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces
Imports GarbeRen.Common.Models

Public Class FileOptCondFactory
    Public Shared Function CreateFileOptCond(dto As FileOptCondDto) As FileOptCond
        If dto Is Nothing Then Return Nothing

        Dim condMapper As IMapper(Of FileOptCond, FileOptCondDto) = New FileOptCondMapper()
        Dim condition As FileOptCond = condMapper.MapToDomain(dto)
        ' Skipping this call would leave the condition without its FileOpt, since the mapper never
        ' sets it.
        FileOptCondPostProcessFactory.LinkFileOptCondReferences(condition, dto)
        Return condition
    End Function

    Public Shared Function CreateFileOptCondDto(domain As FileOptCond) As FileOptCondDto
        If domain Is Nothing Then Return Nothing

        Dim condMapper As IMapper(Of FileOptCond, FileOptCondDto) = New FileOptCondMapper()
        Dim condDto As FileOptCondDto = condMapper.MapToDto(domain)
        FileOptCondPostProcessFactory.LinkFileOptCondReferences(condDto, domain)
        Return condDto
    End Function
End Class
