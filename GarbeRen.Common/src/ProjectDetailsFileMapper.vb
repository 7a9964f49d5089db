' Converts a project details file, made of a file name plus an ordered list of categories, between
' domain and DTO forms. Each category is handed to ProjectDetailsCategoryMapper, which in turn
' maps its entries through ProjectDetailsEntryMapper, so one call converts the whole three-level
' tree.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class ProjectDetailsFileMapper
    Implements IMapper(Of ProjectDetailsFile, ProjectDetailsFileDto)

    Private ReadOnly _projectDetailsCategoryMapper As IMapper(Of ProjectDetailsCategory, ProjectDetailsCategoryDto)

    Public Sub New()
        _projectDetailsCategoryMapper = New ProjectDetailsCategoryMapper()
    End Sub

    Public Function MapToDomain(dto As ProjectDetailsFileDto) As ProjectDetailsFile Implements IMapper(Of ProjectDetailsFile, ProjectDetailsFileDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        Dim detailsFile As New ProjectDetailsFile() With {
            .FileName = dto.FileName
        }
        ' With no category list, the result carries only the file name. For example, a DTO with
        ' FileName set and ProjectDetails Nothing maps to a file with that name and no categories
        ' added.
        If dto.ProjectDetails Is Nothing Then Return detailsFile
        For Each categoryDto In dto.ProjectDetails
            Dim category = _projectDetailsCategoryMapper.MapToDomain(categoryDto)
            detailsFile.ProjectDetails.Add(category)
        Next
        Return detailsFile
    End Function

    Public Function MapToDto(domain As ProjectDetailsFile) As ProjectDetailsFileDto Implements IMapper(Of ProjectDetailsFile, ProjectDetailsFileDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        Dim dto As New ProjectDetailsFileDto() With {
            .FileName = domain.FileName
        }
        ' The domain side applies the same early return, so a null category list gives a DTO with
        ' just the file name.
        If domain.ProjectDetails Is Nothing Then Return dto
        For Each category In domain.ProjectDetails
            Dim categoryDto = _projectDetailsCategoryMapper.MapToDto(category)
            dto.ProjectDetails.Add(categoryDto)
        Next
        Return dto
    End Function

End Class
