Imports System.IO
Imports GarbeRen.Common.Models

Partial Module DispatchTools

    ''' <summary>
    ''' Reads a multifamily dispatch note for its summary window. Nothing when the file is missing
    ''' or cannot be read.
    ''' </summary>
    Public Function GetMultifamilyJobSummaryData(fiDispatchNote As FileInfo) As MultifamilyJobSummaryData
        ' A null or missing file returns Nothing before any reader is made. The caller gets the
        ' same Nothing as for a note that fails to read.
        If fiDispatchNote Is Nothing OrElse Not fiDispatchNote.Exists Then Return Nothing
        Try
            Dim dto = DispatchNoteDaoFactory.Create(fiDispatchNote.FullName).GetDispatchNote(True)
            If dto Is Nothing Then Return Nothing
            ' Each Resolved value falls back to the job value when the output value is Nothing or
            ' empty. For example, OutputName "" with JobName "Lot12" gives ResolvedOutputName
            ' "Lot12", while OutputName "Lot12-A" is kept as is.
            Dim data As New MultifamilyJobSummaryData With {
                .JobName = dto.JobName,
                .CreatedBy = dto.CreatedBy,
                .DateCreated = dto.DateCreated,
                .IsRevitJob = dto.IsRevitJob,
                .NotifyEmailAddress = dto.NotifyEmailAddress,
                .IsJobPriorityHigh = dto.IsJobPriorityHigh,
                .AssemblyTemplate = dto.AssemblyTemplate,
                .IsAutoAssemble = dto.IsAutoAssemble,
                .JobLocation = dto.JobLocation,
                .OutputLocation = dto.OutputLocation,
                .OutputName = dto.OutputName,
                .IsOutPutLocationCustom = dto.IsOutPutLocationCustom,
                .IsOutPutNameCustom = dto.IsOutPutNameCustom,
                .ResolvedOutputName = If(String.IsNullOrEmpty(dto.OutputName), dto.JobName, dto.OutputName),
                .ResolvedOutputLocation = If(String.IsNullOrEmpty(dto.OutputLocation), dto.JobLocation, dto.OutputLocation),
                .ExecuteRoutines = dto.ExecuteRoutines,
                .ExportFBX = dto.ExportFBX,
                .ExportIFC = dto.ExportIFC,
                .ExportXray = dto.ExportXray,
                .CloudModel = dto.CloudModel,
                .IsDWF = dto.IsDWF,
                .IsDWFx = dto.IsDWFx,
                .IsPDF = dto.IsPDF
            }
            ' A note with no unit list still gives a summary, with no units added to data.Units.
            If dto.MultifamilyUnits IsNot Nothing Then
                ' One mapper serves every unit, and units are appended in the order the note lists
                ' them.
                Dim mapper As New MultifamilySummaryUnitMapper()
                For Each unit In dto.MultifamilyUnits
                    data.Units.Add(mapper.MapToDomain(unit))
                Next
            End If
            Return data
        Catch ex As Exception
            ' Any exception from the factory, the read or the mapping ends here as Nothing, so a
            ' caller cannot tell a broken note from a missing one.
            Return Nothing
        End Try
    End Function

End Module
