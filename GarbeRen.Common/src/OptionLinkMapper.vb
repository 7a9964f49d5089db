Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Mapper for OptionLink domain object and OptionLinkDto DTO
Public Class OptionLinkMapper
    Implements IMapper(Of OptionLink, OptionLinkDto)

    Private ReadOnly optGroupMapper As IMapper(Of OptGroup, OptGroupDto)

    Public Sub New()
        ' One option group mapper serves every group in both directions.
        optGroupMapper = New OptGroupMapper()
    End Sub

    ' Map from OptionLinkDto to OptionLink domain object
    Public Function MapToDomain(dto As OptionLinkDto) As OptionLink Implements IMapper(Of OptionLink, OptionLinkDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")

        Dim domain As New OptionLink(dto.FilePath, dto.Rule)
        ' With no groups in the DTO, the link is returned with only FilePath and Rule set.
        If dto.OptGroups Is Nothing Then Return domain ' Something wrong

        ' Loop through all OptGroups in dto
        For Each item In dto.OptGroups
            Dim optGroup As OptGroup = optGroupMapper.MapToDomain(item)
            ' Same two steps as OptGroupFactory: copy fields, then add selections and the
            ' default. Each group is added only once it is complete.
            OptGroupPostProcessFactory.LinkOptGroupReferences(optGroup, item)
            domain.OptGroups.Add(optGroup)
        Next

        Return domain

    End Function

    ' Map from OptionLink domain object to OptionLinkDto
    Public Function MapToDto(domain As OptionLink) As OptionLinkDto Implements IMapper(Of OptionLink, OptionLinkDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")

        Dim dto As New OptionLinkDto()
        dto.FilePath = domain.FilePath
        dto.Rule = domain.Rule

        ' With no groups on the domain side, the DTO carries only FilePath and Rule.
        If domain.OptGroups Is Nothing Then Return dto ' Something wrong

        ' Loop through all OptGroups in domain
        For Each item In domain.OptGroups
            Dim optGroupDto As OptGroupDto = optGroupMapper.MapToDto(item)
            ' Selections and the default are matched by code before the group DTO joins the
            ' list.
            OptGroupPostProcessFactory.LinkOptGroupReferences(optGroupDto, item)
            dto.OptGroups.Add(optGroupDto)
        Next

        Return dto

    End Function

End Class
