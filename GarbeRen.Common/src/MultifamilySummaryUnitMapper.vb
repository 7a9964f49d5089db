' Copies a multifamily unit's settings between the MultifamilySummaryUnit domain model and
' MultifamilyUnitDto, property for property, in both directions. Both methods carry the same set
' of properties, so mapping to a DTO and back returns the same scalar values. The two option-code
' string lists are rebuilt as new lists rather than shared, and a missing list becomes an empty
' one. The class keeps no state, so one instance can serve any number of calls.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Mapper for MultifamilySummaryUnit domain object and MultifamilyUnitDto DTO
Public Class MultifamilySummaryUnitMapper
    Implements IMapper(Of MultifamilySummaryUnit, MultifamilyUnitDto)

    ''' <summary>
    ''' Nothing to set up: this mapper calls no nested mapper, unlike LotSheetMapper or
    ''' OptPackageGroupMapper.
    ''' </summary>
    Public Sub New()
    End Sub

    ' Map from MultifamilyUnitDto to MultifamilySummaryUnit domain object
    Public Function MapToDomain(dto As MultifamilyUnitDto) As MultifamilySummaryUnit Implements IMapper(Of MultifamilySummaryUnit, MultifamilyUnitDto).MapToDomain
        ' A null DTO throws here instead of producing Nothing, so callers must check before
        ' mapping.
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")

        ' Each property is assigned as is. This list must stay in step with the one in MapToDto,
        ' or a property added to only one side is lost on a round trip.
        Dim domain As New MultifamilySummaryUnit() With {
            .UnitNumber = dto.UnitNumber,
            .UnitTitle = dto.UnitTitle,
            .SourceFile = dto.SourceFile,
            .ProjectFile = dto.ProjectFile,
            .IsMirrorProject = dto.IsMirrorProject,
            .IsUsePreviouslySolvedProject = dto.IsUsePreviouslySolvedProject,
            .IsSolveRoutines = dto.IsSolveRoutines,
            .ExportFBX = dto.ExportFBX,
            .ExportIFC = dto.ExportIFC,
            .ExportXray = dto.ExportXray,
            .IsDWF = dto.IsDWF,
            .IsDWFx = dto.IsDWFx,
            .IsPDF = dto.IsPDF,
            .IsUploadToCloud = dto.IsUploadToCloud,
            .JobLocation = dto.JobLocation,
            .JobName = dto.JobName,
            .OutputLocation = dto.OutputLocation,
            .OutputName = dto.OutputName,
            .IsOutPutLocationCustom = dto.IsOutPutLocationCustom,
            .IsOutPutNameCustom = dto.IsOutPutNameCustom,
            .IsUseGeneralSettingsForPublishSection = dto.IsUseGeneralSettingsForPublishSection,
            .IsUseGeneralSettingsForJobSection = dto.IsUseGeneralSettingsForJobSection,
            .ClientName = dto.ClientName,
            .ProjectAddress = dto.ProjectAddress,
            .Subdivision = dto.Subdivision,
            .LotNumber = dto.LotNumber,
            .FrontBackUnitOffset = dto.FrontBackUnitOffset,
            .VerticalUnitOffset = dto.VerticalUnitOffset
        }

        ' Codes
        domain.SelectedOptGroups = If(dto.SelectedOptGroups Is Nothing,
            New List(Of String)(),
            New List(Of String)(dto.SelectedOptGroups))

        ' The package-group codes get the same null guard, so callers can enumerate both lists
        ' without checking for Nothing. For example, Nothing gives a list of 0 items, while
        ' {"A","B"} gives a new list holding "A" and "B".
        domain.SelectedOptPackageGroups = If(dto.SelectedOptPackageGroups Is Nothing,
            New List(Of String)(),
            New List(Of String)(dto.SelectedOptPackageGroups))

        ' The returned unit shares no list instance with the DTO, so codes added to it later leave
        ' the DTO unchanged.
        Return domain

    End Function

    ' Map from MultifamilySummaryUnit domain object to MultifamilyUnitDto
    Public Function MapToDto(domain As MultifamilySummaryUnit) As MultifamilyUnitDto Implements IMapper(Of MultifamilySummaryUnit, MultifamilyUnitDto).MapToDto
        ' Same null contract as MapToDomain: a missing domain object throws ArgumentNullException.
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")

        ' Mirror of the domain initializer; keep both property lists identical.
        Dim dto As New MultifamilyUnitDto() With {
            .UnitNumber = domain.UnitNumber,
            .UnitTitle = domain.UnitTitle,
            .SourceFile = domain.SourceFile,
            .ProjectFile = domain.ProjectFile,
            .IsMirrorProject = domain.IsMirrorProject,
            .IsUsePreviouslySolvedProject = domain.IsUsePreviouslySolvedProject,
            .IsSolveRoutines = domain.IsSolveRoutines,
            .ExportFBX = domain.ExportFBX,
            .ExportIFC = domain.ExportIFC,
            .ExportXray = domain.ExportXray,
            .IsDWF = domain.IsDWF,
            .IsDWFx = domain.IsDWFx,
            .IsPDF = domain.IsPDF,
            .IsUploadToCloud = domain.IsUploadToCloud,
            .JobLocation = domain.JobLocation,
            .JobName = domain.JobName,
            .OutputLocation = domain.OutputLocation,
            .OutputName = domain.OutputName,
            .IsOutPutLocationCustom = domain.IsOutPutLocationCustom,
            .IsOutPutNameCustom = domain.IsOutPutNameCustom,
            .IsUseGeneralSettingsForPublishSection = domain.IsUseGeneralSettingsForPublishSection,
            .IsUseGeneralSettingsForJobSection = domain.IsUseGeneralSettingsForJobSection,
            .ClientName = domain.ClientName,
            .ProjectAddress = domain.ProjectAddress,
            .Subdivision = domain.Subdivision,
            .LotNumber = domain.LotNumber,
            .FrontBackUnitOffset = domain.FrontBackUnitOffset,
            .VerticalUnitOffset = domain.VerticalUnitOffset
        }

        ' Codes
        dto.SelectedOptGroups = If(domain.SelectedOptGroups Is Nothing,
            New List(Of String)(),
            New List(Of String)(domain.SelectedOptGroups))

        ' Copying into new lists lets the DTO's codes be edited without changing the domain unit's
        ' selections, and a null domain list still becomes an empty DTO list.
        dto.SelectedOptPackageGroups = If(domain.SelectedOptPackageGroups Is Nothing,
            New List(Of String)(),
            New List(Of String)(domain.SelectedOptPackageGroups))

        Return dto

    End Function

End Class
