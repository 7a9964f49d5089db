' Copies a project detail entry's name, value and checked state between domain and DTO forms. Name
' and value go through the domain constructor, and IsChecked is set afterward.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class ProjectDetailsEntryMapper
    Implements IMapper(Of ProjectDetailsEntry, ProjectDetailsEntryDto)

    Public Function MapToDomain(dto As ProjectDetailsEntryDto) As ProjectDetailsEntry Implements IMapper(Of ProjectDetailsEntry, ProjectDetailsEntryDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        Dim entry As New ProjectDetailsEntry(dto.Name, dto.Value)
        entry.IsChecked = dto.IsChecked
        Return entry
    End Function

    Public Function MapToDto(domain As ProjectDetailsEntry) As ProjectDetailsEntryDto Implements IMapper(Of ProjectDetailsEntry, ProjectDetailsEntryDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        ' There are no nested objects here, so the mapper keeps no state and a single instance can
        ' be reused freely.
        Dim entryDto As New ProjectDetailsEntryDto() With {
            .Name = domain.Name,
            .Value = domain.Value,
            .IsChecked = domain.IsChecked
        }
        Return entryDto
    End Function

End Class
