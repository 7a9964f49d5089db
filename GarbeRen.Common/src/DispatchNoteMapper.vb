' Converts a dispatch note and everything it holds between the DTO and the domain model. Scalar
' job fields are copied directly, while the failure message and solve item lists are rebuilt
' element by element through two child mappers held in fields, so nested objects follow the same
' rules as when mapped on their own. Both directions have the same shape, and a field added to one
' must be added to the other to survive a round trip.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces
Imports System.Collections.ObjectModel
Imports GarbeRen.Common.Models

Public Class DispatchNoteMapper
    Implements IMapper(Of DispatchNote, DispatchNoteDto)

    ''' <summary>
    ''' Child mappers are created once per DispatchNoteMapper and reused for every element of every
    ''' note it maps.
    ''' </summary>
    Private ReadOnly messageMapper As IMapper(Of FailureMessage, FailureMessageDto) =
        New FailureMessageMapper()
    Private ReadOnly itemMapper As IMapper(Of SolveItem, SolveItemDto) =
        New SolveItemMapper()

    Public Function MapToDomain(dto As DispatchNoteDto) As DispatchNote Implements IMapper(Of DispatchNote, DispatchNoteDto).MapToDomain
        If dto Is Nothing Then
            Throw New ArgumentNullException("dto", "DTO object cannot be null.")
        End If

        ' Both collections start as new empty ObservableCollections, so the returned note never
        ' shares list instances with the DTO and adding to one list does not show in the other.
        Dim note As DispatchNote = New DispatchNote() With {
            .JobId = dto.JobId,
            .JobName = dto.JobName,
            .JobNumber = dto.JobNumber,
            .JobType = dto.JobType,
            .JobPriority = dto.JobPriority,
            .Source = dto.Source,
            .IsRevitJob = dto.IsRevitJob,
            .DispatchNoteFile = dto.DispatchNoteFile,
            .JobDirectory = dto.JobDirectory,
            .JobFile = dto.JobFile,
            .JobOptionsFile = dto.JobOptionsFile,
            .JobDetailsFile = dto.JobDetailsFile,
            .ExportFBX = dto.ExportFBX,
            .ExportIFC = dto.ExportIFC,
            .ExportXray = dto.ExportXray,
            .CloudModel = dto.CloudModel,
            .ExportPDF = dto.ExportPDF,
            .MirrorPlan = dto.MirrorPlan,
            .CollectDetails = dto.CollectDetails,
            .NotifyEmailAddress = dto.NotifyEmailAddress,
            .PullLocation = dto.PullLocation,
            .NumFailed = dto.NumFailed,
            .FailureMessages = New ObservableCollection(Of FailureMessage)(),
            .CreatedBy = dto.CreatedBy,
            .DateCreated = dto.DateCreated,
            .SolveItems = New ObservableCollection(Of SolveItem)(),
            .GarbeRenFile = dto.GarbeRenFile
        }

        ' Elements are added in index order, so the domain list keeps the DTO's order and count;
        ' for a DTO with three failure messages, indexes 0 to 2 are mapped and appended. The Any
        ' check only skips the loop for an empty list.
        If dto.FailureMessages.Any Then
            For i = 0 To dto.FailureMessages.Count - 1
                note.FailureMessages.Add(messageMapper.MapToDomain(dto.FailureMessages(i)))
            Next
        End If

        If dto.SolveItems.Any Then
            For i = 0 To dto.SolveItems.Count - 1
                note.SolveItems.Add(itemMapper.MapToDomain(dto.SolveItems(i)))
            Next
        End If

        Return note
    End Function

    Public Function MapToDto(domain As DispatchNote) As DispatchNoteDto Implements IMapper(Of DispatchNote, DispatchNoteDto).MapToDto
        If domain Is Nothing Then
            Throw New ArgumentNullException("domain", "Domain object cannot be null.")
        End If

        Dim dto As DispatchNoteDto = New DispatchNoteDto() With {
            .JobId = domain.JobId,
            .JobName = domain.JobName,
            .JobNumber = domain.JobNumber,
            .JobType = domain.JobType,
            .JobPriority = domain.JobPriority,
            .Source = domain.Source,
            .IsRevitJob = domain.IsRevitJob,
            .DispatchNoteFile = domain.DispatchNoteFile,
            .JobDirectory = domain.JobDirectory,
            .JobFile = domain.JobFile,
            .JobOptionsFile = domain.JobOptionsFile,
            .JobDetailsFile = domain.JobDetailsFile,
            .ExportFBX = domain.ExportFBX,
            .ExportIFC = domain.ExportIFC,
            .ExportXray = domain.ExportXray,
            .CloudModel = domain.CloudModel,
            .ExportPDF = domain.ExportPDF,
            .MirrorPlan = domain.MirrorPlan,
            .CollectDetails = domain.CollectDetails,
            .NotifyEmailAddress = domain.NotifyEmailAddress,
            .PullLocation = domain.PullLocation,
            .NumFailed = domain.NumFailed,
            .FailureMessages = New ObservableCollection(Of FailureMessageDto)(),
            .CreatedBy = domain.CreatedBy,
            .DateCreated = domain.DateCreated,
            .SolveItems = New ObservableCollection(Of SolveItemDto)(),
            .GarbeRenFile = domain.GarbeRenFile
        }

        ' A Nothing entry in FailureMessages makes the child mapper throw ArgumentNullException,
        ' which aborts the whole conversion with no partial result returned.
        If domain.FailureMessages.Any Then
            For i = 0 To domain.FailureMessages.Count - 1
                dto.FailureMessages.Add(messageMapper.MapToDto(domain.FailureMessages(i)))
            Next
        End If

        If domain.SolveItems.Any Then
            For i = 0 To domain.SolveItems.Count - 1
                dto.SolveItems.Add(itemMapper.MapToDto(domain.SolveItems(i)))
            Next
        End If

        Return dto
    End Function
End Class
