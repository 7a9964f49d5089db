Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.IO
Imports System.Text.RegularExpressions
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Views

Namespace ViewModels
    ''' <summary>
    ''' View model of one unit tab of the multifamily solve (ported from the Revit add-in's twin).
    ''' Most settings are dependency properties whose change callbacks validate the new value;
    ''' errors are reported through INotifyDataErrorInfo, the computed IsExpanderEnabled and the
    ''' tooltips through INotifyPropertyChanged.
    ''' </summary>
    Public Class UnitTabViewModel
        Inherits DependencyObject
        Implements INotifyDataErrorInfo, INotifyPropertyChanged

        ' Error messages for each property name; a key is removed, not emptied, when cleared.
        Private ReadOnly _errors As New Dictionary(Of String, List(Of String))

        ''' <summary>
        ''' Offset messages that ValidateOffset chooses between using the shared metric setting. A
        ''' property never holds more than one message, so setting a new one replaces the old.
        ''' </summary>
        Const UnitImperialMsgError As String = "Input must be in format 0'0"" (e.g., 5'10"", -2'6"", -0'6""). "
        Const UnitMetricMsgError As String = "Input must be a valid integer millimeter. Decimal numbers are not allowed."
        ''' <summary>
        ''' Empty and NotExist messages are told apart by checking null or empty text before the
        ''' disk is consulted.
        ''' </summary>
        Const msgJobLocationEmpty As String = "Job Location path cannot be empty."
        Const msgJobLocationNotExist As String = "Job Location does not exist."
        Const msgOutputLocationEmpty As String = "Output Location path cannot be empty."
        Const msgOutputLocationNotExist As String = "Output Location does not exist."
        Const msgProjectFileEmpty As String = "Project file path cannot be empty."
        Const msgProjectFileNotExist As String = "Project file does not exist."
        Const msgJobNameEmpty As String = "Job Name cannot be empty."
        Const msgOutputNameEmpty As String = "Output Name cannot be empty."
        ''' <summary>
        ''' Both offset tooltip properties return one of these two texts, chosen each time they are
        ''' read.
        ''' </summary>
        Private Const Tooltip_Metric As String = "Enter values in integer millimeters without the millimeters symbol."
        Private Const Tooltip_Imperial As String = "Enter a value in feet and inches format. Example: 5'10"", -2'6"", or -0'6""."

        ''' <summary>
        ''' Registered defaults do not run the change callbacks, so the first state is validated
        ''' here: ProjectFile starts empty and carries its error until a file is chosen.
        ''' </summary>
        Public Sub New(unitNumber As Integer)
            ' unitNumber 2 gives "Unit 2 Settings". UnitTitle has no callback, so setting it
            ' triggers no validation.
            UnitTitle = $"Unit {unitNumber} Settings"
            ' IsUseGeneralSettingsForJobSection defaults to True, so the job location and name
            ' checks clear instead of flagging. Only ProjectFile's error remains, and HasErrors
            ' starts True.
            ValidateJobLocation(JobLocation)
            ValidateProjectFile(ProjectFile)
            ValidateJobName(JobName)
        End Sub

        ''' <summary>
        ''' Worked out from MultifamilySolveSettings.Instance on every read and not stored. The view
        ''' learns of a unit change only when RefreshTooltips raises PropertyChanged.
        ''' </summary>
        Public ReadOnly Property VerticalUnitOffsetTooltip As String
            Get
                Return If(MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve, Tooltip_Metric, Tooltip_Imperial)
            End Get
        End Property

        ''' <summary>
        ''' Returns the same text as VerticalUnitOffsetTooltip; both follow the shared unit setting.
        ''' </summary>
        Public ReadOnly Property FrontBackUnitOffsetTooltip As String
            Get
                Return If(MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve, Tooltip_Metric, Tooltip_Imperial)
            End Get
        End Property

        ''' <summary>
        ''' Raises the tooltips only; offsets already entered are not revalidated.
        ''' </summary>
        Public Sub RefreshTooltips()
            ' Both names must be raised because neither tooltip is a dependency property, so WPF
            ' cannot see their values change.
            RaisePropertyChanged(NameOf(VerticalUnitOffsetTooltip))
            RaisePropertyChanged(NameOf(FrontBackUnitOffsetTooltip))
        End Sub

        ''' <summary>
        ''' Not a dependency property. OnIsUsePreviouslySolvedProjectChanged raises PropertyChanged
        ''' for it whenever the flag it inverts changes.
        ''' </summary>
        Public ReadOnly Property IsExpanderEnabled As Boolean
            Get
                Return Not IsUsePreviouslySolvedProject
            End Get
        End Property

        Public Shared ReadOnly UnitTitleProperty As DependencyProperty = DependencyProperty.Register(
            "UnitTitle", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty))
        Public Property UnitTitle As String
            Get
                Return CType(GetValue(UnitTitleProperty), String)
            End Get
            Set(value As String)
                SetValue(UnitTitleProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The garberen.xml that UpdateSelOptsControl hands to the option tree. The two file
        ''' commands set it, and it is never validated.
        ''' </summary>
        Public Shared ReadOnly SourceFileProperty As DependencyProperty = DependencyProperty.Register(
            "SourceFile", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty))
        Public Property SourceFile As String
            Get
                Return CType(GetValue(SourceFileProperty), String)
            End Get
            Set(value As String)
                SetValue(SourceFileProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered as "IsUsePreviouslySolvedProject", the name the wrapper and bindings use. Its
        ''' callback drives both expanders and IsExpanderEnabled.
        ''' </summary>
        Public Shared ReadOnly ReadOnlyIsUsePreviouslySolvedProjectProperty As DependencyProperty = DependencyProperty.Register(
            "IsUsePreviouslySolvedProject", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False, New PropertyChangedCallback(AddressOf OnIsUsePreviouslySolvedProjectChanged)))
        Public Property IsUsePreviouslySolvedProject As Boolean
            Get
                Return CType(GetValue(ReadOnlyIsUsePreviouslySolvedProjectProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(ReadOnlyIsUsePreviouslySolvedProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Offsets are kept as the text the user typed. The callback checks that text against the
        ''' unit system in force at that moment.
        ''' </summary>
        Public Shared ReadOnly VerticalUnitOffsetProperty As DependencyProperty = DependencyProperty.Register(
            "VerticalUnitOffset", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnVerticalUnitOffsetChanged)))
        Public Property VerticalUnitOffset As String
            Get
                Return CType(GetValue(VerticalUnitOffsetProperty), String)
            End Get
            Set(value As String)
                SetValue(VerticalUnitOffsetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to empty. Because the default runs no callback, the constructor's explicit
        ''' validation is what gives the initial error.
        ''' </summary>
        Public Shared ReadOnly ProjectFileProperty As DependencyProperty = DependencyProperty.Register(
            "ProjectFile", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnProjectFileChanged)))
        Public Property ProjectFile As String
            Get
                Return CType(GetValue(ProjectFileProperty), String)
            End Get
            Set(value As String)
                SetValue(ProjectFileProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Checked by the same ValidateOffset rule as VerticalUnitOffset.
        ''' </summary>
        Public Shared ReadOnly FrontBackUnitOffsetProperty As DependencyProperty = DependencyProperty.Register(
            "FrontBackUnitOffset", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnFrontBackUnitOffsetChanged)))
        Public Property FrontBackUnitOffset As String
            Get
                Return CType(GetValue(FrontBackUnitOffsetProperty), String)
            End Get
            Set(value As String)
                SetValue(FrontBackUnitOffsetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True. Its callback clears the output errors when turned on, rechecks job
        ''' location and name either way, and sets IsExpandedPublishSettings.
        ''' </summary>
        Public Shared ReadOnly IsUseGeneralSettingsForPublishSectionProperty As DependencyProperty = DependencyProperty.Register(
            "IsUseGeneralSettingsForPublishSection", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(True, New PropertyChangedCallback(AddressOf OnIsUseGeneralSettingsForPublishSectionChanged)))
        Public Property IsUseGeneralSettingsForPublishSection As Boolean
            Get
                Return CType(GetValue(IsUseGeneralSettingsForPublishSectionProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsUseGeneralSettingsForPublishSectionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Required only when the job section uses its own settings and no previously solved
        ''' project is used.
        ''' </summary>
        Public Shared ReadOnly JobLocationProperty As DependencyProperty = DependencyProperty.Register(
            "JobLocation", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnJobLocationChanged)))
        Public Property JobLocation As String
            Get
                Return CType(GetValue(JobLocationProperty), String)
            End Get
            Set(value As String)
                SetValue(JobLocationProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The "*Job Name*" placeholder is the default, and OutputNameCustomCommand writes it back.
        ''' It counts as non-empty text, so it never fails the empty check.
        ''' </summary>
        Public Shared ReadOnly OutputNameProperty As DependencyProperty = DependencyProperty.Register(
            "OutputName", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata("*Job Name*", New PropertyChangedCallback(AddressOf OnOutputNameChanged)))
        Public Property OutputName As String
            Get
                Return CType(GetValue(OutputNameProperty), String)
            End Get
            Set(value As String)
                SetValue(OutputNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read only by OutputNameCustomCommand; setting this flag alone leaves OutputName
        ''' unchanged.
        ''' </summary>
        Public Shared ReadOnly IsOutPutNameCustomProperty As DependencyProperty = DependencyProperty.Register(
            "IsOutPutNameCustom", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsOutPutNameCustom As Boolean
            Get
                Return CType(GetValue(IsOutPutNameCustomProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsOutPutNameCustomProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Free text with no callback or validation; EmailRecipient is only stored.
        ''' </summary>
        Public Shared ReadOnly EmailRecipientProperty As DependencyProperty = DependencyProperty.Register(
            "EmailRecipient", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty))
        Public Property EmailRecipient As String
            Get
                Return CType(GetValue(EmailRecipientProperty), String)
            End Get
            Set(value As String)
                SetValue(EmailRecipientProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to empty. Whether empty is an error depends on the job-section and
        ''' previous-project flags.
        ''' </summary>
        Public Shared ReadOnly JobNameProperty As DependencyProperty = DependencyProperty.Register(
            "JobName", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnJobNameChanged)))
        Public Property JobName As String
            Get
                Return CType(GetValue(JobNameProperty), String)
            End Get
            Set(value As String)
                SetValue(JobNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The "*Job Folder*" default is no real folder, so OnOutputLocationChanged accepts this
        ''' exact text by name.
        ''' </summary>
        Public Shared ReadOnly OutputLocationProperty As DependencyProperty = DependencyProperty.Register(
            "OutputLocation", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata("*Job Folder*", New PropertyChangedCallback(AddressOf OnOutputLocationChanged)))
        Public Property OutputLocation As String
            Get
                Return CType(GetValue(OutputLocationProperty), String)
            End Get
            Set(value As String)
                SetValue(OutputLocationProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read only by OutputLocationCustomCommand, which decides between JobLocation and the
        ''' placeholder.
        ''' </summary>
        Public Shared ReadOnly IsOutPutLocationCustomProperty As DependencyProperty = DependencyProperty.Register(
            "IsOutPutLocationCustom", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsOutPutLocationCustom As Boolean
            Get
                Return CType(GetValue(IsOutPutLocationCustomProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsOutPutLocationCustomProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This and the other publish format flags below default to False and have no callbacks;
        ''' they are only stored for the job.
        ''' </summary>
        Public Shared ReadOnly IsDWFProperty As DependencyProperty = DependencyProperty.Register(
            "IsDWF", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsDWF As Boolean
            Get
                Return CType(GetValue(IsDWFProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsDWFProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsDWFxProperty As DependencyProperty = DependencyProperty.Register(
            "IsDWFx", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsDWFx As Boolean
            Get
                Return CType(GetValue(IsDWFxProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsDWFxProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsPDFProperty As DependencyProperty = DependencyProperty.Register(
            "IsPDF", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsPDF As Boolean
            Get
                Return CType(GetValue(IsPDFProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsPDFProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Like IsJobPriorityHigh below, a plain stored flag with no callback.
        ''' </summary>
        Public Shared ReadOnly IsSolveOnLspRemoteProperty As DependencyProperty = DependencyProperty.Register(
            "IsSolveOnLspRemote", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsSolveOnLspRemote As Boolean
            Get
                Return CType(GetValue(IsSolveOnLspRemoteProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsSolveOnLspRemoteProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsJobPriorityHighProperty As DependencyProperty = DependencyProperty.Register(
            "IsJobPriorityHigh", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsJobPriorityHigh As Boolean
            Get
                Return CType(GetValue(IsJobPriorityHighProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsJobPriorityHighProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True. Its callback rechecks job location and name, whose exemption depends
        ''' on this flag, and opens the job-details expander when the flag is turned off.
        ''' </summary>
        Public Shared ReadOnly IsUseGeneralSettingsForJobSectionProperty As DependencyProperty = DependencyProperty.Register(
            "IsUseGeneralSettingsForJobSection", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(True, New PropertyChangedCallback(AddressOf IsUseGeneralSettingsForJobSectionChanged)))
        Public Property IsUseGeneralSettingsForJobSection As Boolean
            Get
                Return CType(GetValue(IsUseGeneralSettingsForJobSectionProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsUseGeneralSettingsForJobSectionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ClientName and the address, subdivision and lot fields below are free text with no
        ''' validation.
        ''' </summary>
        Public Shared ReadOnly ClientNameProperty As DependencyProperty = DependencyProperty.Register(
            "ClientName", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty))
        Public Property ClientName As String
            Get
                Return CType(GetValue(ClientNameProperty), String)
            End Get
            Set(value As String)
                SetValue(ClientNameProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ProjectAddressProperty As DependencyProperty = DependencyProperty.Register(
            "ProjectAddress", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty))
        Public Property ProjectAddress As String
            Get
                Return CType(GetValue(ProjectAddressProperty), String)
            End Get
            Set(value As String)
                SetValue(ProjectAddressProperty, value)
            End Set
        End Property

        Public Shared ReadOnly SubdivisionProperty As DependencyProperty = DependencyProperty.Register(
            "Subdivision", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty))
        Public Property Subdivision As String
            Get
                Return CType(GetValue(SubdivisionProperty), String)
            End Get
            Set(value As String)
                SetValue(SubdivisionProperty, value)
            End Set
        End Property

        Public Shared ReadOnly LotNumberProperty As DependencyProperty = DependencyProperty.Register(
            "LotNumber", GetType(String), GetType(UnitTabViewModel), New PropertyMetadata(String.Empty))
        Public Property LotNumber As String
            Get
                Return CType(GetValue(LotNumberProperty), String)
            End Get
            Set(value As String)
                SetValue(LotNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The export, mirror, routine and cloud flags from here on default to False and have no
        ''' callbacks.
        ''' </summary>
        Public Shared ReadOnly IsFBXProperty As DependencyProperty = DependencyProperty.Register(
            "IsFBX", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsFBX As Boolean
            Get
                Return CType(GetValue(IsFBXProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsFBXProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsIFCProperty As DependencyProperty = DependencyProperty.Register(
            "IsIFC", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsIFC As Boolean
            Get
                Return CType(GetValue(IsIFCProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsIFCProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsConnectProperty As DependencyProperty = DependencyProperty.Register(
            "IsConnect", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsConnect As Boolean
            Get
                Return CType(GetValue(IsConnectProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsConnectProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsMirrorProjectProperty As DependencyProperty = DependencyProperty.Register(
            "IsMirrorProject", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsMirrorProject As Boolean
            Get
                Return CType(GetValue(IsMirrorProjectProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsMirrorProjectProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsSolveRoutinesProperty As DependencyProperty = DependencyProperty.Register(
            "IsSolveRoutines", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsSolveRoutines As Boolean
            Get
                Return CType(GetValue(IsSolveRoutinesProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsSolveRoutinesProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsUploadToCloudProperty As DependencyProperty = DependencyProperty.Register(
            "IsUploadToCloud", GetType(Boolean), GetType(UnitTabViewModel), New PropertyMetadata(False))
        Public Property IsUploadToCloud As Boolean
            Get
                Return CType(GetValue(IsUploadToCloudProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsUploadToCloudProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered without metadata, so it defaults to False. The callbacks write it to open or
        ''' close the expander.
        ''' </summary>
        Public Shared ReadOnly IsExpandedJobDetailsProperty As DependencyProperty = DependencyProperty.Register(
            "IsExpandedJobDetails", GetType(Boolean), GetType(UnitTabViewModel))
        Public Property IsExpandedJobDetails As Boolean
            Get
                Return CType(GetValue(IsExpandedJobDetailsProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsExpandedJobDetailsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsExpandedPublishSettingsProperty As DependencyProperty = DependencyProperty.Register(
            "IsExpandedPublishSettings", GetType(Boolean), GetType(UnitTabViewModel))
        Public Property IsExpandedPublishSettings As Boolean
            Get
                Return CType(GetValue(IsExpandedPublishSettingsProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsExpandedPublishSettingsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' No default value, so it is Nothing until the view assigns it. It must be set before
        ''' UpdateSelOptsControl or ClearSelOptsControl runs, because both use it directly.
        ''' </summary>
        Public Shared ReadOnly SelOptsControlProperty As DependencyProperty = DependencyProperty.Register(
            "SelOptsControl", GetType(ucSelectOptions), GetType(UnitTabViewModel))
        Public Property SelOptsControl As ucSelectOptions
            Get
                Return CType(GetValue(SelOptsControlProperty), ucSelectOptions)
            End Get
            Set(value As ucSelectOptions)
                SetValue(SelOptsControlProperty, value)
            End Set
        End Property

#Region "Change callbacks"
        ''' <summary>
        ''' Runs only when the value actually changes. Turning it on closes both expanders. Turning
        ''' it off reopens each expander whose section uses its own settings; for example,
        ''' IsUseGeneralSettingsForJobSection False expands job details.
        ''' </summary>
        Private Shared Sub OnIsUsePreviouslySolvedProjectChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim vm = DirectCast(d, UnitTabViewModel)
            vm.RaisePropertyChanged(NameOf(vm.IsExpanderEnabled))
            If vm.IsUsePreviouslySolvedProject Then
                ' The existing garberen.xml already holds the job and publish settings.
                vm.IsExpandedJobDetails = False
                vm.IsExpandedPublishSettings = False
            Else
                ' Each expander follows its own section flag: it is open exactly when that section
                ' does not use the general settings.
                vm.IsExpandedJobDetails = Not vm.IsUseGeneralSettingsForJobSection
                vm.IsExpandedPublishSettings = Not vm.IsUseGeneralSettingsForPublishSection
            End If
        End Sub

        Private Shared Sub OnVerticalUnitOffsetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            ' e.NewValue is passed on so the check sees the value that was just set.
            DirectCast(d, UnitTabViewModel).ValidateOffset(NameOf(VerticalUnitOffset), CStr(e.NewValue))
        End Sub

        Private Shared Sub OnFrontBackUnitOffsetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, UnitTabViewModel).ValidateOffset(NameOf(FrontBackUnitOffset), CStr(e.NewValue))
        End Sub

        ''' <summary>
        ''' Metric needs whole millimetres ("-150"), imperial feet and inches ("5'10""").
        ''' </summary>
        Private Sub ValidateOffset(propertyName As String, newValue As String)
            ' The unit system is read when validation runs. In metric "-150" passes and "5'10""
            ' fails; in imperial the reverse holds.
            If MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve Then
                If IsValidInteger(newValue) Then ClearErrors(propertyName) Else AddError(propertyName, UnitMetricMsgError)
            Else
                If IsValidFeetInchFormat(newValue) Then ClearErrors(propertyName) Else AddError(propertyName, UnitImperialMsgError)
            End If
        End Sub

        Private Shared Sub OnProjectFileChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            ' Dropped by Logger when logging is not initialized; validation goes ahead either way.
            Logger.LogDebug($"{NameOf(UnitTabViewModel)}.{NameOf(OnProjectFileChanged)}")
            DirectCast(d, UnitTabViewModel).ValidateProjectFile(CStr(e.NewValue))
        End Sub

        Private Shared Sub OnJobLocationChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Logger.LogDebug($"{NameOf(UnitTabViewModel)}.{NameOf(OnJobLocationChanged)}")
            Dim vm = DirectCast(d, UnitTabViewModel)
            Dim newValue = CStr(e.NewValue)
            ' The exemption is checked before emptiness, so an empty path is accepted while
            ' general settings or a previous project are in use. The rules match
            ' ValidateJobLocation but apply to e.NewValue.
            If vm.IsUseGeneralSettingsForJobSection OrElse vm.IsUsePreviouslySolvedProject Then
                vm.ClearErrors(NameOf(JobLocation))
            ElseIf String.IsNullOrEmpty(newValue) Then
                vm.AddError(NameOf(JobLocation), msgJobLocationEmpty)
            ElseIf Directory.Exists(newValue) Then
                vm.ClearErrors(NameOf(JobLocation))
            Else
                vm.AddError(NameOf(JobLocation), msgJobLocationNotExist)
            End If
        End Sub

        Private Shared Sub OnOutputLocationChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Logger.LogDebug($"{NameOf(UnitTabViewModel)}.{NameOf(OnOutputLocationChanged)}")
            Dim vm = DirectCast(d, UnitTabViewModel)
            Dim newValue = CStr(e.NewValue)
            If vm.IsUseGeneralSettingsForJobSection OrElse vm.IsUsePreviouslySolvedProject Then
                vm.ClearErrors(NameOf(OutputLocation))
            ElseIf String.IsNullOrEmpty(newValue) Then
                vm.AddError(NameOf(OutputLocation), msgOutputLocationEmpty)
            ElseIf Directory.Exists(newValue) OrElse newValue = "*Job Folder*" Then
                vm.ClearErrors(NameOf(OutputLocation))
            Else
                vm.AddError(NameOf(OutputLocation), msgOutputLocationNotExist)
            End If
        End Sub

        Private Shared Sub OnOutputNameChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Logger.LogDebug($"{NameOf(UnitTabViewModel)}.{NameOf(OnOutputNameChanged)}")
            Dim vm = DirectCast(d, UnitTabViewModel)
            ' An exemption or any non-empty value clears the error. A value made only of spaces
            ' counts as non-empty here.
            If vm.IsUseGeneralSettingsForJobSection OrElse vm.IsUsePreviouslySolvedProject OrElse Not String.IsNullOrEmpty(CStr(e.NewValue)) Then
                vm.ClearErrors(NameOf(OutputName))
            Else
                vm.AddError(NameOf(OutputName), msgOutputNameEmpty)
            End If
        End Sub

        Private Shared Sub OnJobNameChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Logger.LogDebug($"{NameOf(UnitTabViewModel)}.{NameOf(OnJobNameChanged)}")
            Dim vm = DirectCast(d, UnitTabViewModel)
            ' Same rule as ValidateJobName, applied to the value just set.
            If vm.IsUseGeneralSettingsForJobSection OrElse vm.IsUsePreviouslySolvedProject OrElse Not String.IsNullOrEmpty(CStr(e.NewValue)) Then
                vm.ClearErrors(NameOf(JobName))
            Else
                vm.AddError(NameOf(JobName), msgJobNameEmpty)
            End If
        End Sub

        Private Shared Sub OnIsUseGeneralSettingsForPublishSectionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Logger.LogDebug($"{NameOf(UnitTabViewModel)}.{NameOf(OnIsUseGeneralSettingsForPublishSectionChanged)}")
            Dim vm = DirectCast(d, UnitTabViewModel)
            ' On: the general settings supply output location and name, so their errors are
            ' dropped without a check. Job location and name are rechecked under the current
            ' job-section and previous-project flags.
            If CBool(e.NewValue) Then
                vm.ValidateJobLocation(vm.JobLocation)
                vm.ClearErrors(NameOf(OutputLocation))
                vm.ClearErrors(NameOf(OutputName))
                vm.ValidateJobName(vm.JobName)
                vm.IsExpandedPublishSettings = False
            Else
                ' Off: only job location and name are rechecked here, and the publish expander
                ' opens.
                vm.ValidateJobLocation(vm.JobLocation)
                vm.ValidateJobName(vm.JobName)
                vm.IsExpandedPublishSettings = True
            End If
        End Sub

        Private Shared Sub IsUseGeneralSettingsForJobSectionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Logger.LogDebug($"{NameOf(UnitTabViewModel)}.{NameOf(IsUseGeneralSettingsForJobSectionChanged)}")
            Dim vm = DirectCast(d, UnitTabViewModel)
            ' Rechecked because both exemptions read this flag. For example, switching it to False
            ' while JobName is empty adds msgJobNameEmpty at once.
            vm.ValidateJobLocation(vm.JobLocation)
            vm.ValidateJobName(vm.JobName)
            ' Opens job details when the unit uses its own job settings, and closes them
            ' otherwise.
            vm.IsExpandedJobDetails = Not CBool(e.NewValue)
        End Sub
#End Region

#Region "Validation"
        Private Function IsValidFeetInchFormat(input As String) As Boolean
            If String.IsNullOrWhiteSpace(input) Then Return True ' empty input lets the user clear it
            ' Optional minus, feet digits, an apostrophe, one or two inch digits where a two-digit
            ' value starts with 0 or 1, then a double quote. "5'10"" and "-0'6"" pass; "5'10"
            ' without the quote and "5' 10"" fail. A match running over 250 ms throws
            ' RegexMatchTimeoutException.
            Return Regex.IsMatch(input, "^(-?\d+)'[0-1]?\d\""$", RegexOptions.None, TimeSpan.FromMilliseconds(250))
        End Function

        Private Function IsValidInteger(input As String) As Boolean
            ' Empty or whitespace-only text passes, the same as in the feet-and-inches check.
            If String.IsNullOrWhiteSpace(input) Then Return True
            ' Digits only, with an optional leading minus: "-150" passes, "1.5" and "150mm" fail.
            ' There is no length or range limit.
            Return Regex.IsMatch(input, "^-?\d+$", RegexOptions.None, TimeSpan.FromMilliseconds(250))
        End Function

        ''' <summary>
        ''' Used by the constructor and the two section callbacks. It reads the value passed in
        ''' instead of an event argument.
        ''' </summary>
        Private Sub ValidateJobLocation(currentJobLocation As String)
            If IsUseGeneralSettingsForJobSection OrElse IsUsePreviouslySolvedProject Then
                ClearErrors(NameOf(JobLocation))
            ElseIf String.IsNullOrEmpty(currentJobLocation) Then
                AddError(NameOf(JobLocation), msgJobLocationEmpty)
            ElseIf Directory.Exists(currentJobLocation) Then
                ClearErrors(NameOf(JobLocation))
            Else
                AddError(NameOf(JobLocation), msgJobLocationNotExist)
            End If
        End Sub

        ''' <summary>
        ''' A project file is always required; the extension must be ".rvt" in any letter case.
        ''' </summary>
        Private Sub ValidateProjectFile(currentProjectFile As String)
            ' Unlike the other checks, no flag exempts ProjectFile; a project is always required.
            If String.IsNullOrEmpty(currentProjectFile) Then
                AddError(NameOf(ProjectFile), msgProjectFileEmpty)
            ElseIf File.Exists(currentProjectFile) AndAlso String.Equals(Path.GetExtension(currentProjectFile), ".rvt", StringComparison.OrdinalIgnoreCase) Then
                ClearErrors(NameOf(ProjectFile))
            Else
                AddError(NameOf(ProjectFile), msgProjectFileNotExist)
            End If
        End Sub

        Private Sub ValidateJobName(currentJobName As String)
            ' Only null or "" is an error; a name made only of spaces passes.
            If IsUseGeneralSettingsForJobSection OrElse IsUsePreviouslySolvedProject OrElse Not String.IsNullOrEmpty(currentJobName) Then
                ClearErrors(NameOf(JobName))
            Else
                AddError(NameOf(JobName), msgJobNameEmpty)
            End If
        End Sub

        Private Sub AddError(propertyName As String, errorMessage As String)
            ' A property's list is created on its first error.
            If Not _errors.ContainsKey(propertyName) Then _errors(propertyName) = New List(Of String)
            ' A message different from the current one replaces the list, so each property holds
            ' at most one message. Repeating the same message changes nothing and raises no
            ' ErrorsChanged, so repeated validation does not flood the binding.
            If Not _errors(propertyName).Contains(errorMessage) Then
                _errors(propertyName).Clear()
                _errors(propertyName).Add(errorMessage)
                RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs(propertyName))
            End If
        End Sub

        Private Sub ClearErrors(propertyName As String)
            ' Remove returns False when the property has no entry, so a property that is already
            ' valid raises no event.
            If _errors.Remove(propertyName) Then
                RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs(propertyName))
            End If
        End Sub

        Public ReadOnly Property HasErrors As Boolean Implements INotifyDataErrorInfo.HasErrors
            Get
                ' Keys are removed, not emptied, when cleared, so any remaining key means some
                ' property is in error.
                Return _errors.Any()
            End Get
        End Property

        Public Event ErrorsChanged As EventHandler(Of DataErrorsChangedEventArgs) Implements INotifyDataErrorInfo.ErrorsChanged

        Public Function GetErrors(propertyName As String) As IEnumerable Implements INotifyDataErrorInfo.GetErrors
            ' Nothing or an unknown name, including the entity-level request, gets a new empty
            ' list. Otherwise the stored list itself is returned.
            Return If(propertyName IsNot Nothing AndAlso _errors.ContainsKey(propertyName), _errors(propertyName), New List(Of String))
        End Function

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub RaisePropertyChanged(propertyName As String)
            ' Needed only for the computed properties; dependency properties notify WPF through
            ' their own system.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
#End Region

#Region "Option tree and commands"
        ''' <summary>
        ''' Reloads the option tree from SourceFile without the user's saved selections.
        ''' </summary>
        Public Sub UpdateSelOptsControl()
            ' The load flag is reset and the source and mode flags are set before
            ' UserControl_Loaded is called directly, with no sender or arguments. SourceFile must
            ' already hold the file to load.
            SelOptsControl.InitialLoadComplete = False
            SelOptsControl.lspecFile = SourceFile
            SelOptsControl.LoadUserSelections = False
            SelOptsControl.ShowOptSets = False
            SelOptsControl.LoadFromSolveMultifamily = True
            SelOptsControl.UserControl_Loaded(Nothing, Nothing)
        End Sub

        Private Sub ClearSelOptsControl()
            ' Removes only the option groups; lspecFile and the mode flags keep their last values.
            SelOptsControl.OptGroups.Clear()
        End Sub

        Public ReadOnly Property SelectJobLocationCommand As ICommand
            Get
                ' PickFolder returns the old value on cancel. Setting a dependency property to an
                ' equal value runs no callback, so nothing is revalidated.
                Return New RelayCommand(Sub(o) JobLocation = PickFolder(JobLocation))
            End Get
        End Property

        Public ReadOnly Property SelectOutputLocationCommand As ICommand
            Get
                Return New RelayCommand(Sub(o) OutputLocation = PickFolder(OutputLocation))
            End Get
        End Property

        Private Shared Function PickFolder(current As String) As String
            ' A WinForms folder dialog is used from WPF and opens at the current path.
            Dim dialog As New System.Windows.Forms.FolderBrowserDialog With {.SelectedPath = current}
            ' The dialog blocks until closed; only OK replaces the value.
            Return If(dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK, dialog.SelectedPath, current)
        End Function

        Public ReadOnly Property SelectSourceFileCommand As ICommand
            Get
                Return New RelayCommand(Sub(o)
                                            ' The filter only offers files named exactly
                                            ' garberen.xml.
                                            Dim dlg As New System.Windows.Forms.OpenFileDialog With {.Title = "Select GarbeRen.xml File", .Filter = "garberen.xml files (garberen.xml)|garberen.xml"}
                                            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                                                ' SourceFile is set before UpdateSelOptsControl
                                                ' because that method copies it into lspecFile.
                                                SourceFile = dlg.FileName
                                                UpdateSelOptsControl()
                                            End If
                                        End Sub)
            End Get
        End Property

        ''' <summary>
        ''' The garberen.xml beside the chosen project becomes the source of the option tree,
        ''' unless a previously solved project is used or no such file exists.
        ''' </summary>
        Public ReadOnly Property SelectProjectFileCommand As ICommand
            Get
                Return New RelayCommand(Sub(o)
                                            Dim dlg As New System.Windows.Forms.OpenFileDialog With {.Title = "Select Revit Project File", .Filter = "Revit Project Files (*.rvt)|*.rvt"}
                                            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                                                ' Setting ProjectFile first runs its callback, so
                                                ' the new path is validated before the option tree
                                                ' is touched.
                                                ProjectFile = dlg.FileName
                                                ' The project's folder decides the source: plan.rvt
                                                ' in folder Lot12 gives Lot12\garberen.xml.
                                                ' SourceFile is set even when that file does not
                                                ' exist.
                                                SourceFile = Path.Combine(New FileInfo(dlg.FileName).Directory.FullName, "garberen.xml")
                                                ' A previously solved project or a missing
                                                ' garberen.xml leaves the tree empty instead of
                                                ' reloading it.
                                                If IsUsePreviouslySolvedProject OrElse Not File.Exists(SourceFile) Then
                                                    ClearSelOptsControl()
                                                Else
                                                    UpdateSelOptsControl()
                                                End If
                                            End If
                                        End Sub)
            End Get
        End Property

        Public ReadOnly Property OutputNameCustomCommand As ICommand
            Get
                ' When checked, the current JobName is copied once, and later JobName edits do not
                ' follow it. When unchecked, the placeholder returns and OnOutputNameChanged
                ' accepts it as non-empty.
                Return New RelayCommand(Sub(o) OutputName = If(IsOutPutNameCustom, JobName, "*Job Name*"))
            End Get
        End Property

        Public ReadOnly Property OutputLocationCustomCommand As ICommand
            Get
                ' When checked, OutputLocation starts as the job folder path; when unchecked, it
                ' goes back to the placeholder that OnOutputLocationChanged accepts by its exact
                ' text.
                Return New RelayCommand(Sub(o) OutputLocation = If(IsOutPutLocationCustom, JobLocation, "*Job Folder*"))
            End Get
        End Property
#End Region

    End Class
End Namespace
