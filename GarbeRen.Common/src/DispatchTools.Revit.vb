Imports System.IO
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.ViewModels
Imports GarbeRen.DataIsolation
Imports GarbeRen.DataIsolation.DTOs

Partial Module DispatchTools

    ''' <summary>
    ''' Queues the multifamily solve set up in the dialog for a Revit server: the general tab
    ''' (viewModel.obj) gives the job, the unit tabs give one unit each with the options selected
    ''' in it. The note is written by GarbeRen.DataIsolation's DispatchNoteDao, which the server's
    ''' multifamily job reads back.
    ''' </summary>
    Public Sub CreateMultifamilyDispatchNote(viewModel As MultifamilySolveViewModel, dispatchQueue As String, Optional jobPriority As JobPriority = JobPriority.Normal)
        ' The queue folder is made if it is absent, so the write at the end has a folder to go
        ' into.
        Dim diDispatch As New DirectoryInfo(dispatchQueue)
        If Not diDispatch.Exists Then diDispatch.Create()

        ' DirectCast throws InvalidCastException when obj is not a GeneralTabViewModel. When obj
        ' is Nothing, g is Nothing and the first g member read below throws.
        Dim g = DirectCast(viewModel.obj, GeneralTabViewModel)
        ' The same fresh GUID is both the note's JobId and part of its file name, so each dispatch
        ' writes its own file.
        Dim jobId As String = Guid.NewGuid().ToString()
        ' CType between the two JobPriority enums converts by underlying number, so members that
        ' belong together in the two enums must share values.
        Dim dto As New DispatchNoteDto With {
            .IsRevitJob = True,
            .JobId = jobId,
            .JobName = g.JobName,
            .JobType = Enums.JobType.Multifamily,
            .JobPriority = CType(jobPriority, Enums.JobPriority),
            .AssemblyTemplate = g.AssemblyTemplate,
            .IsAutoAssemble = g.IsAutoAssemble,
            .NotifyEmailAddress = g.EmailRecipient,
            .CreatedBy = Environment.UserName,
            .JobLocation = g.JobLocation,
            .OutputLocation = g.OutputLocation,
            .OutputName = g.OutputName,
            .IsOutPutLocationCustom = g.IsOutPutLocationCustom,
            .IsOutPutNameCustom = g.IsOutPutNameCustom,
            .ClientName = g.ClientName,
            .ProjectAddress = g.ProjectAddress,
            .Subdivision = g.Subdivision,
            .LotNumber = g.LotNumber,
            .IsDWF = g.IsDWF,
            .IsDWFx = g.IsDWFx,
            .IsPDF = g.IsPDF,
            .IsSolveOnLspRemote = g.IsSolveOnLspRemote,
            .IsJobPriorityHigh = g.IsJobPriorityHigh,
            .ExportFBX = g.IsFBX,
            .ExportIFC = g.IsIFC,
            .ExportXray = g.IsConnect,
            .ExecuteRoutines = g.IsSolveRoutines,
            .CloudModel = g.IsUploadToCloud,
            .MultifamilyUnits = New List(Of MultifamilyUnitDto)
        }

        ' Units are numbered from 1 in the order of viewModel.Units. Count + 1 is read before this
        ' unit is added, so the first unit gets 1, the second 2, and so on.
        For Each u In viewModel.Units
            Dim unit As New MultifamilyUnitDto With {
                .UnitNumber = dto.MultifamilyUnits.Count + 1,
                .UnitTitle = u.UnitTitle,
                .SourceFile = u.SourceFile,
                .ProjectFile = u.ProjectFile,
                .IsMirrorProject = u.IsMirrorProject,
                .IsUsePreviouslySolvedProject = u.IsUsePreviouslySolvedProject,
                .IsSolveRoutines = u.IsSolveRoutines,
                .ExportFBX = u.IsFBX,
                .ExportIFC = u.IsIFC,
                .ExportXray = u.IsConnect,
                .IsDWF = u.IsDWF,
                .IsDWFx = u.IsDWFx,
                .IsPDF = u.IsPDF,
                .IsUploadToCloud = u.IsUploadToCloud,
                .JobLocation = u.JobLocation,
                .JobName = u.JobName,
                .OutputLocation = u.OutputLocation,
                .OutputName = u.OutputName,
                .IsOutPutLocationCustom = u.IsOutPutLocationCustom,
                .IsOutPutNameCustom = u.IsOutPutNameCustom,
                .IsUseGeneralSettingsForPublishSection = u.IsUseGeneralSettingsForPublishSection,
                .IsUseGeneralSettingsForJobSection = u.IsUseGeneralSettingsForJobSection,
                .ClientName = u.ClientName,
                .ProjectAddress = u.ProjectAddress,
                .Subdivision = u.Subdivision,
                .LotNumber = u.LotNumber,
                .FrontBackUnitOffset = u.FrontBackUnitOffset,
                .VerticalUnitOffset = u.VerticalUnitOffset
            }
            ' A unit with no option control gets no selections. Each inner check skips only its
            ' own collection, so a unit can carry options without packages or packages without
            ' options.
            If u.SelOptsControl IsNot Nothing Then
                If u.SelOptsControl.OptGroups IsNot Nothing Then
                    For Each og As OptGroup In u.SelOptsControl.OptGroups
                        ' Each selected option is stored by Code and Name only.
                        For Each os As OptSel In og.GetSelOpts(False)
                            unit.SelectedOptSels.Add(New MultifamilyOptSelDto With {.Code = os.Code, .Name = os.Name})
                        Next
                    Next
                End If
                If u.SelOptsControl.OptPackageGroups IsNot Nothing Then
                    For Each opg As OptPackageGroup In u.SelOptsControl.OptPackageGroups
                        ' Packages are stored by name only, as plain strings in
                        ' SelectedOptPackageGroups.
                        For Each op As OptPackage In opg.GetSelPacks()
                            unit.SelectedOptPackageGroups.Add(op.Name)
                        Next
                    Next
                End If
            End If
            ' Adding here, after the unit is built, is what keeps the Count + 1 numbering above in
            ' step.
            dto.MultifamilyUnits.Add(unit)
        Next

        ' The note is written only after every unit is built, so an exception in the loop leaves
        ' no file in the queue. The file name is DispatchNotePrefix, then the job GUID, then
        ' ".xml", inside dispatchQueue.
        DispatchNoteDaoFactory.Create(Path.Combine(dispatchQueue, DispatchNotePrefix & jobId & ".xml")).CreateMultifamilyDispatchNote(dto)
    End Sub

End Module
