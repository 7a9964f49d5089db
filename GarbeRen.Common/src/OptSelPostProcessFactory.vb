' Fills the group reference of an option selection after its flat mapping. Two overloads are told
' apart only by parameter order: (domain, dto) sets the domain's group from the DTO, and (dto,
' domain) sets the DTO's group from the domain. Each mapped group is then handed to
' OptGroupPostProcessFactory for its own references.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.Interfaces

Public Class OptSelPostProcessFactory

    Public Shared Sub LinkOptSelReferences(domain As OptSel, dto As OptSelDto)
        ' Returns without doing anything if either side is null, so callers can invoke it without
        ' checking first.
        If domain Is Nothing OrElse dto Is Nothing Then Exit Sub

        Dim groupMapper As IMapper(Of OptGroup, OptGroupDto) = New OptGroupMapper()

        Dim group As OptGroup = Nothing
        If dto.OptGroup IsNot Nothing Then
            group = groupMapper.MapToDomain(dto.OptGroup)
            OptGroupPostProcessFactory.LinkOptGroupReferences(group, dto.OptGroup)
        End If
        ' Assigned even when the source has no group, which clears any group already on the
        ' target.
        domain.OptGroup = group
    End Sub

    Public Shared Sub LinkOptSelReferences(dto As OptSelDto, domain As OptSel)
        If domain Is Nothing OrElse dto Is Nothing Then Exit Sub

        Dim groupMapper As IMapper(Of OptGroup, OptGroupDto) = New OptGroupMapper()

        Dim dtoGroup As OptGroupDto = Nothing
        If domain.OptGroup IsNot Nothing Then
            dtoGroup = groupMapper.MapToDto(domain.OptGroup)
            OptGroupPostProcessFactory.LinkOptGroupReferences(dtoGroup, domain.OptGroup)
        End If
        dto.OptGroup = dtoGroup
    End Sub

End Class
