' Copies the clean-up option flags between the DTO and the domain settings object, one Boolean for
' one Boolean in each direction. Both methods throw ArgumentNullException on a null argument
' rather than returning Nothing, so callers must check before mapping.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces
Imports GarbeRen.Common.Models

Public Class CleanUpSettingsMapper
    Implements IMapper(Of CleanUpSettings, CleanUpSettingsDto)

    Public Function MapToDomain(dto As CleanUpSettingsDto) As CleanUpSettings Implements IMapper(Of CleanUpSettings, CleanUpSettingsDto).MapToDomain
        If dto Is Nothing Then
            Throw New ArgumentNullException("dto", "DTO object cannot be null.")
        End If

        ' IsSelectAllSelected is copied as stored, not recomputed from the other flags, so a
        ' record can hold True here while some individual flags are False.
        Dim result As CleanUpSettings = New CleanUpSettings() With {
            .IsProjectFileSelected = dto.IsProjectFileSelected,
            .IsSheetsFileSelected = dto.IsSheetsFileSelected,
            .IsXMLFileSelected = dto.IsXMLFileSelected,
            .IsSelectAllSelected = dto.IsSelectAllSelected,
            .IsBackupSolvedFilesSelected = dto.IsBackupSolvedFilesSelected,
            .IsSolvedXMLFileSelected = dto.IsSolvedXMLFileSelected,
            .IsSolveHistoryXMLFileSelected = dto.IsSolveHistoryXMLFileSelected,
            .IsBackupRevitFilesSelected = dto.IsBackupRevitFilesSelected,
            .IsPostBackupRevitFilesSelected = dto.IsPostBackupRevitFilesSelected
        }

        Return result
    End Function

    Public Function MapToDto(domain As CleanUpSettings) As CleanUpSettingsDto Implements IMapper(Of CleanUpSettings, CleanUpSettingsDto).MapToDto
        If domain Is Nothing Then
            Throw New ArgumentNullException("domain", "Domain object cannot be null.")
        End If

        ' The field list must match the one in MapToDomain; a flag added to one side but not the
        ' other is left at whatever the new object starts with after a save and reload.
        Dim dto As CleanUpSettingsDto = New CleanUpSettingsDto() With {
            .IsProjectFileSelected = domain.IsProjectFileSelected,
            .IsSheetsFileSelected = domain.IsSheetsFileSelected,
            .IsXMLFileSelected = domain.IsXMLFileSelected,
            .IsSelectAllSelected = domain.IsSelectAllSelected,
            .IsBackupSolvedFilesSelected = domain.IsBackupSolvedFilesSelected,
            .IsSolvedXMLFileSelected = domain.IsSolvedXMLFileSelected,
            .IsSolveHistoryXMLFileSelected = domain.IsSolveHistoryXMLFileSelected,
            .IsBackupRevitFilesSelected = domain.IsBackupRevitFilesSelected,
            .IsPostBackupRevitFilesSelected = domain.IsPostBackupRevitFilesSelected
        }

        Return dto
    End Function
End Class
