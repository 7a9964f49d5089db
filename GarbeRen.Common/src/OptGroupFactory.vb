Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Factory for creating OptGroup domain and DTO objects
Public Class OptGroupFactory

    ' Create OptGroup domain object from OptGroupDto
    Public Shared Function CreateOptGroup(dto As OptGroupDto)
        ' Return nothing if the data is not available
        If dto Is Nothing Then Return Nothing
        ' Map
        Dim mapper As IMapper(Of OptGroup, OptGroupDto) = New OptGroupMapper
        ' The mapper copies scalar fields only. Selections and the default are attached by the
        ' link step below, so without that step the group has no options.
        Dim domain = mapper.MapToDomain(dto)
        ' Post process
        OptGroupPostProcessFactory.LinkOptGroupReferences(domain, dto)
        ' Return
        Return domain
    End Function

    ' Create OptGroupDto from OptGroup domain object
    Public Shared Function CreateOptGroupDto(domain As OptGroup)
        ' Return nothing if the data is not available
        If domain Is Nothing Then Return Nothing
        ' Map
        Dim mapper As IMapper(Of OptGroup, OptGroupDto) = New OptGroupMapper
        ' Same order for the DTO: copy fields first, then add option DTOs and resolve the
        ' default by code.
        Dim dto = mapper.MapToDto(domain)
        ' Post process
        OptGroupPostProcessFactory.LinkOptGroupReferences(dto, domain)
        ' Return
        Return dto
    End Function

End Class
