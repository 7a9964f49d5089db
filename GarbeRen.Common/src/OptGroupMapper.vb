' Converts an option group between the OptGroup domain model and OptGroupDto by copying only the
' group's own settings. The option selections, their parent links and the default selection are
' left alone here. OptGroupPostProcessFactory.LinkOptGroupReferences fills them in, and
' OptGroupFactory and OptionLinkMapper call it right after each mapping.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Mapper for OptGroup domain object and OptGroupDto DTO
Public Class OptGroupMapper
    Implements IMapper(Of OptGroup, OptGroupDto)

    Public Sub New()
    End Sub

    ' Map from OptGroupDto to OptGroup domain object
    Public Function MapToDomain(dto As OptGroupDto) As OptGroup Implements IMapper(Of OptGroup, OptGroupDto).MapToDomain
        ' A null input throws; OptGroupFactory checks for Nothing first and returns Nothing
        ' instead.
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")

        ' Create option group
        Dim optGroup As New OptGroup(
            dto.Sort,
            dto.Name,
            dto.Rule,
            dto.MultiSel,
            dto.RequireSel
        )

        ' These values are not constructor arguments, so they are set after construction.
        optGroup.Code = dto.Code
        optGroup.IsLinked = dto.IsLinked
        optGroup.Prefix = dto.Prefix
        optGroup.Elevations = dto.Elevations
        optGroup.FloorsFoundations = dto.FloorsFoundations

        Return optGroup

    End Function

    ' Map from OptGroup domain object to OptGroupDto
    Public Function MapToDto(domain As OptGroup) As OptGroupDto Implements IMapper(Of OptGroup, OptGroupDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")

        ' Create OptGroupDto
        Dim dto As New OptGroupDto(
            domain.Sort,
            domain.Name,
            domain.Rule,
            domain.MultiSel,
            domain.RequireSel
        )

        ' Elevations and FloorsFoundations are assigned as they are, not rebuilt into new
        ' collections the way the unit mapper rebuilds its code lists.
        dto.Code = domain.Code
        dto.IsLinked = domain.IsLinked
        dto.Prefix = domain.Prefix
        dto.Elevations = domain.Elevations
        dto.FloorsFoundations = domain.FloorsFoundations

        Return dto

    End Function

End Class
