' Converts a named category of project detail entries between domain and DTO forms. Each entry is
' mapped by the ProjectDetailsEntryMapper held for the lifetime of this instance. The name goes
' through the domain constructor in one direction and an object initializer in the other.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class ProjectDetailsCategoryMapper
    Implements IMapper(Of ProjectDetailsCategory, ProjectDetailsCategoryDto)

    Private ReadOnly _projectDetailsEntryMapper As IMapper(Of ProjectDetailsEntry, ProjectDetailsEntryDto)

    Public Sub New()
        _projectDetailsEntryMapper = New ProjectDetailsEntryMapper()
    End Sub

    Public Function MapToDomain(dto As ProjectDetailsCategoryDto) As ProjectDetailsCategory Implements IMapper(Of ProjectDetailsCategory, ProjectDetailsCategoryDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        Dim category As New ProjectDetailsCategory(dto.Name)
        ' Entries is walked through List(Of T).ForEach, which visits items in order, so the domain
        ' category keeps the DTO's entry order.
        dto.Entries.ForEach(Sub(entryDto)
                                Dim entry = _projectDetailsEntryMapper.MapToDomain(entryDto)
                                category.Entries.Add(entry)
                            End Sub)
        Return category
    End Function

    Public Function MapToDto(domain As ProjectDetailsCategory) As ProjectDetailsCategoryDto Implements IMapper(Of ProjectDetailsCategory, ProjectDetailsCategoryDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        Dim dto As New ProjectDetailsCategoryDto() With {
            .Name = domain.Name
        }
        ' Entries are appended in source order, so a round trip through both methods preserves
        ' their sequence.
        For Each entry In domain.Entries
            Dim entryDto = _projectDetailsEntryMapper.MapToDto(entry)
            dto.Entries.Add(entryDto)
        Next
        Return dto
    End Function

End Class
