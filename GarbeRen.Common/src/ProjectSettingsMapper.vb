Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

''' <summary>
''' Copies project settings field by field. Add any new setting to both methods. Otherwise it is
''' dropped on save, or it keeps the new object's starting value on load.
''' </summary>
Public Class ProjectSettingsMapper
    Implements IMapper(Of ProjectSettings, ProjectSettingsDto)

    ''' <summary>
    ''' Builds a new ProjectSettings on each call and only reads from the DTO, so the caller gets an
    ''' object separate from the one it passed in.
    ''' </summary>
    Public Function MapToDomain(dto As ProjectSettingsDto) As ProjectSettings Implements IMapper(Of ProjectSettings, ProjectSettingsDto).MapToDomain
        ' A missing DTO fails at once with ArgumentNullException, so a caller never gets a
        ' default-filled settings object in place of absent data.
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        ' Any setting not assigned below keeps whatever value the ProjectSettings constructor
        ' gives it.
        Dim domain As New ProjectSettings()
        domain.IsRotatedPlan = dto.IsRotatedPlan
        domain.CenterLabelMaxObjectExtents = dto.CenterLabelMaxObjectExtents
        domain.GroupLabelsMaxObjectDistance = dto.GroupLabelsMaxObjectDistance
        domain.IgnoreWarningsWithoutResolutions = dto.IgnoreWarningsWithoutResolutions
        domain.ExportDrawings = dto.ExportDrawings
        domain.XrayDatabase = dto.XrayDatabase
        domain.ReloadLinkedDrawingsAfterSolve = dto.ReloadLinkedDrawingsAfterSolve
        Return domain
    End Function

    ''' <summary>
    ''' Lists the same seven properties in the same order as MapToDomain, so the two lists can be
    ''' compared line by line.
    ''' </summary>
    Public Function MapToDto(domain As ProjectSettings) As ProjectSettingsDto Implements IMapper(Of ProjectSettings, ProjectSettingsDto).MapToDto
        ' A null domain object throws rather than producing an empty DTO that would be saved as
        ' defaults.
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        ' Creates a fresh DTO on each call and only reads from the domain object.
        Dim dto As New ProjectSettingsDto()
        dto.IsRotatedPlan = domain.IsRotatedPlan
        dto.CenterLabelMaxObjectExtents = domain.CenterLabelMaxObjectExtents
        dto.GroupLabelsMaxObjectDistance = domain.GroupLabelsMaxObjectDistance
        dto.IgnoreWarningsWithoutResolutions = domain.IgnoreWarningsWithoutResolutions
        dto.ExportDrawings = domain.ExportDrawings
        dto.XrayDatabase = domain.XrayDatabase
        dto.ReloadLinkedDrawingsAfterSolve = domain.ReloadLinkedDrawingsAfterSolve
        Return dto
    End Function

End Class
