' Converts an option set and its list of option selections between domain and DTO forms. Each
' selection goes through the shared OptSelMapper for its fields and then through
' OptSelPostProcessFactory to attach its group. Unlike OptSelFactory, this path does not map
' checked-from packages.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class OptSetMapper
    Implements IMapper(Of OptSet, OptSetDto)

    Private ReadOnly _optSelMapper As IMapper(Of OptSel, OptSelDto)

    Public Sub New()
        _optSelMapper = New OptSelMapper()
    End Sub

    Public Function MapToDomain(dto As OptSetDto) As OptSet Implements IMapper(Of OptSet, OptSetDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        Dim domainSet As New OptSet()
        domainSet.Code = dto.Code
        domainSet.Name = dto.Name
        domainSet.ForMaterials = dto.ForMaterials
        domainSet.Description = dto.Description
        ' With a null selection list the set carries only its four scalar fields, and OptSels
        ' stays as the new object left it.
        If dto.OptSels Is Nothing Then Return domainSet
        For Each selDto In dto.OptSels
            Dim optSelDomain = _optSelMapper.MapToDomain(selDto)
            ' Linking must come after MapToDomain, since that call leaves the group empty.
            OptSelPostProcessFactory.LinkOptSelReferences(optSelDomain, selDto)
            domainSet.OptSels.Add(optSelDomain)
        Next
        Return domainSet
    End Function

    Public Function MapToDto(domain As OptSet) As OptSetDto Implements IMapper(Of OptSet, OptSetDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        Dim dto As New OptSetDto()
        dto.Code = domain.Code
        dto.Name = domain.Name
        dto.ForMaterials = domain.ForMaterials
        dto.Description = domain.Description
        If domain.OptSels Is Nothing Then Return dto
        For Each sel In domain.OptSels
            Dim selDto = _optSelMapper.MapToDto(sel)
            ' Uses the DTO-first overload so the group flows from the domain selection into its
            ' DTO.
            OptSelPostProcessFactory.LinkOptSelReferences(selDto, sel)
            dto.OptSels.Add(selDto)
        Next
        Return dto
    End Function

End Class
