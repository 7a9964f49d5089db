' Copies the scalar fields of an option selection between domain and DTO forms, passing some
' through the constructors and assigning six more afterward. The group is always passed as
' Nothing, so callers that need it follow up with OptSelPostProcessFactory.LinkOptSelReferences;
' checked-from packages are handled by OptSelFactory, not here.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class OptSelMapper
    Implements IMapper(Of OptSel, OptSelDto)

    Public Function MapToDomain(dto As OptSelDto) As OptSel Implements IMapper(Of OptSel, OptSelDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        Dim group As OptGroup = Nothing
        ' The last two domain constructor arguments are fixed to False and an empty string,
        ' because the DTO carries no matching values.
        Dim optSelPost As OptSel = New OptSel(dto.Code, dto.Name, dto.Rule, dto.Abbr, dto.IsDefault, group, False, "")
        optSelPost.IncludeAllOptSets = dto.IncludeAllOptSets
        optSelPost.Number = dto.Number
        optSelPost.IsLinked = dto.IsLinked
        optSelPost.IsSelected = dto.IsSelected
        optSelPost.IsEnabled = dto.IsEnabled
        optSelPost.IsVisible = dto.IsVisible
        Return optSelPost
    End Function

    Public Function MapToDto(domain As OptSel) As OptSelDto Implements IMapper(Of OptSel, OptSelDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        Dim dtoGroup As OptGroupDto = Nothing
        ' The group is passed as Nothing for the same reason as in MapToDomain.
        Dim dto As OptSelDto = New OptSelDto(domain.Code, domain.Name, domain.Rule, domain.Abbr, domain.IsDefault, dtoGroup)
        dto.IncludeAllOptSets = domain.IncludeAllOptSets
        dto.Number = domain.Number
        dto.IsLinked = domain.IsLinked
        dto.IsSelected = domain.IsSelected
        dto.IsEnabled = domain.IsEnabled
        dto.IsVisible = domain.IsVisible
        Return dto
    End Function

End Class
