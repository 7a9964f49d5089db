' Copies the flat properties of a Revit project file record, such as paths, names, solve order,
' rule, display flags and identifiers, between domain and DTO forms. Each property is copied by a
' single assignment with no nesting, conversion or checks. IsCloudModel is written to the DTO but
' not read back from it, so it moves only from domain to DTO.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class RevitProjectFileMapper
    Implements IMapper(Of RevitProjectFile, RevitProjectFileDto)

    Public Function MapToDomain(dto As RevitProjectFileDto) As RevitProjectFile Implements IMapper(Of RevitProjectFile, RevitProjectFileDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        ' Properties not assigned below keep whatever value the RevitProjectFile constructor gives
        ' them.
        Dim projectFile As New RevitProjectFile()
        projectFile.SourceFilePath = dto.SourceFilePath
        projectFile.SolvedFilePath = dto.SolvedFilePath
        ' SolveOrder is copied as is, and this mapper does not check its range or uniqueness
        ' across files.
        projectFile.SolveOrder = dto.SolveOrder
        projectFile.FileName = dto.FileName
        projectFile.SolvedFileName = dto.SolvedFileName
        projectFile.Rule = dto.Rule
        projectFile.DontMirror = dto.DontMirror
        projectFile.IsExpanded = dto.IsExpanded
        projectFile.IsEnabled = dto.IsEnabled
        ' All identifiers, including GUID, ProjectId, FolderId and the two Revit GUIDs, are
        ' assigned directly, with no parsing or format checks.
        projectFile.GUID = dto.GUID
        projectFile.ToolTip = dto.ToolTip
        projectFile.ProjectId = dto.ProjectId
        projectFile.FolderId = dto.FolderId
        projectFile.RevitModelGuid = dto.RevitModelGuid
        projectFile.RevitProjectGuid = dto.RevitProjectGuid
        Return projectFile
    End Function

    Public Function MapToDto(domain As RevitProjectFile) As RevitProjectFileDto Implements IMapper(Of RevitProjectFile, RevitProjectFileDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        Dim projectFileDto As New RevitProjectFileDto()
        projectFileDto.SourceFilePath = domain.SourceFilePath
        projectFileDto.SolvedFilePath = domain.SolvedFilePath
        projectFileDto.SolveOrder = domain.SolveOrder
        projectFileDto.FileName = domain.FileName
        projectFileDto.SolvedFileName = domain.SolvedFileName
        projectFileDto.Rule = domain.Rule
        projectFileDto.DontMirror = domain.DontMirror
        projectFileDto.IsExpanded = domain.IsExpanded
        projectFileDto.IsEnabled = domain.IsEnabled
        projectFileDto.GUID = domain.GUID
        projectFileDto.ToolTip = domain.ToolTip
        projectFileDto.ProjectId = domain.ProjectId
        projectFileDto.FolderId = domain.FolderId
        projectFileDto.RevitModelGuid = domain.RevitModelGuid
        projectFileDto.RevitProjectGuid = domain.RevitProjectGuid
        ' This is the only assignment that has no counterpart in MapToDomain.
        projectFileDto.IsCloudModel = domain.IsCloudModel
        Return projectFileDto
    End Function

End Class
