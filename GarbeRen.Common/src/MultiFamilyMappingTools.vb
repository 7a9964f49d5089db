' Copies stored multifamily solve data into the tab view models and restores option checkboxes on
' a selection control. The general and unit mappers read MultiFamilySolveData or
' MultiFamilyUnitData and write one property at a time onto the matching view model, returning
' quietly when either side is Nothing. RestoreOptionSelections works on a control whose option
' groups are already loaded and sets every option's selection from a list of codes.
Option Explicit On
Option Infer On

Imports GarbeRen.Common.Models
Imports GarbeRen.Common.ViewModels
Imports GarbeRen.Common.Views

Public Module MultiFamilyMappingTools

    ''' <summary>
    ''' Data fields prefixed General map to view-model properties of the same name without the
    ''' prefix. Values are assigned straight through, so a Nothing string or a False flag in the
    ''' data overwrites whatever the view model held.
    ''' </summary>
    Public Sub PopulateGeneralTabFromData(ByVal vm As GeneralTabViewModel, ByVal data As MultiFamilySolveData)
        If vm Is Nothing OrElse data Is Nothing Then Return
        vm.AssemblyTemplate = data.AssemblyTemplate
        vm.IsAutoAssemble = data.IsAutoAssemble
        vm.JobLocation = data.GeneralJobLocation
        vm.JobName = data.GeneralJobName
        vm.OutputLocation = data.GeneralOutputLocation
        vm.OutputName = data.GeneralOutputName
        vm.IsOutPutLocationCustom = data.GeneralIsOutPutLocationCustom
        vm.IsOutPutNameCustom = data.GeneralIsOutPutNameCustom
        vm.EmailRecipient = data.GeneralEmailRecipient
        vm.IsDWF = data.GeneralIsDWF
        vm.IsDWFx = data.GeneralIsDWFx
        vm.IsPDF = data.GeneralIsPDF
        vm.IsSolveOnLspRemote = data.GeneralIsSolveOnLspRemote
        vm.IsJobPriorityHigh = data.GeneralIsJobPriorityHigh
        vm.ClientName = data.GeneralClientName
        vm.ProjectAddress = data.GeneralProjectAddress
        vm.Subdivision = data.GeneralSubdivision
        vm.LotNumber = data.GeneralLotNumber
        vm.IsFBX = data.GeneralIsFBX
        vm.IsIFC = data.GeneralIsIFC
        vm.IsConnect = data.GeneralIsConnect
        vm.IsMirrorProject = data.GeneralIsMirrorProject
        vm.IsSolveRoutines = data.GeneralIsSolveRoutines
        vm.IsUploadToCloud = data.GeneralIsUploadToCloud
    End Sub

    ''' <summary>
    ''' Unit fields carry no prefix and add the offsets, the previously-solved flag and the two
    ''' use-general-settings switches. Option selections are not copied here and are restored
    ''' separately through RestoreOptionSelections.
    ''' </summary>
    Public Sub PopulateUnitTabFromData(ByVal vm As UnitTabViewModel, ByVal unitData As MultiFamilyUnitData)
        If vm Is Nothing OrElse unitData Is Nothing Then Return
        vm.ProjectFile = unitData.ProjectFile
        vm.SourceFile = unitData.SourceFile
        vm.VerticalUnitOffset = unitData.VerticalUnitOffset
        vm.FrontBackUnitOffset = unitData.FrontBackUnitOffset
        vm.IsUsePreviouslySolvedProject = unitData.IsUsePreviouslySolvedProject
        vm.IsMirrorProject = unitData.IsMirrorProject
        vm.IsSolveRoutines = unitData.IsSolveRoutines
        vm.IsUploadToCloud = unitData.IsUploadToCloud
        vm.IsFBX = unitData.IsFBX
        vm.IsIFC = unitData.IsIFC
        vm.IsConnect = unitData.IsConnect
        vm.IsUseGeneralSettingsForPublishSection = unitData.IsUseGeneralSettingsForPublishSection
        vm.JobLocation = unitData.JobLocation
        vm.JobName = unitData.JobName
        vm.OutputLocation = unitData.OutputLocation
        vm.OutputName = unitData.OutputName
        vm.IsOutPutLocationCustom = unitData.IsOutPutLocationCustom
        vm.IsOutPutNameCustom = unitData.IsOutPutNameCustom
        vm.EmailRecipient = unitData.EmailRecipient
        vm.IsDWF = unitData.IsDWF
        vm.IsDWFx = unitData.IsDWFx
        vm.IsPDF = unitData.IsPDF
        vm.IsSolveOnLspRemote = unitData.IsSolveOnLspRemote
        vm.IsJobPriorityHigh = unitData.IsJobPriorityHigh
        vm.IsUseGeneralSettingsForJobSection = unitData.IsUseGeneralSettingsForJobSection
        vm.ClientName = unitData.ClientName
        vm.ProjectAddress = unitData.ProjectAddress
        vm.Subdivision = unitData.Subdivision
        vm.LotNumber = unitData.LotNumber
    End Sub

    ''' <summary>
    ''' The method makes no change when the control, the code list or OptGroups is Nothing.
    ''' Otherwise every option is overwritten, so an option whose code is absent is cleared rather
    ''' than left as it was. For example, codes {"A1"} with options A1 and B2 leave A1 selected and
    ''' B2 unselected. List.Contains matches exact, case-sensitive strings, and duplicate codes make
    ''' no difference.
    ''' </summary>
    Public Sub RestoreOptionSelections(ByVal selOptsControl As ucSelectOptions, ByVal selectedCodes As List(Of String))
        If selOptsControl Is Nothing OrElse selectedCodes Is Nothing OrElse selOptsControl.OptGroups Is Nothing Then Return
        For Each group In selOptsControl.OptGroups
            For Each opt In group.OptSels
                opt.IsSelected = selectedCodes.Contains(opt.Code)
            Next
        Next
    End Sub

End Module
