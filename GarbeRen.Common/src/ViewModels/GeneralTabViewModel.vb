' Backs a WPF settings tab with dependency properties for job, output, template, export and
' project fields, and reports invalid entries through INotifyDataErrorInfo. Properties with a
' change callback validate each new value, record or clear a single message per property in the
' _errors dictionary, and raise ErrorsChanged so bound controls update. Dependency property
' callbacks do not run for registered defaults, so both constructors validate the job location,
' assembly template and job name themselves, and a new instance starts with those three errors.
' The folder and file commands assign the chosen path to a property, which sends it through the
' same callback validation. A valid assembly template also updates the metric-unit flag on the
' shared MultifamilySolveSettings instance through an injected check.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports GarbeRen.Common.Helpers

Namespace ViewModels
''' <summary>
''' Implementation of the General Tab of GarbeRen Revit Connector.
''' </summary>
Public Class GeneralTabViewModel
    Inherits DependencyObject
    Implements INotifyDataErrorInfo
    Implements INotifyPropertyChanged

#Region "Constants"

    ''' <summary>
    ''' Messages are stored in _errors under the property name. The validators choose between the
    ''' empty and not-exist variants, so each path property has two possible messages and each name
    ''' property has one.
    ''' </summary>
    Private Const msgJobNameEmpty As String = "Job Name cannot be empty."
    Private Const msgOutputNameEmpty As String = "Output Name cannot be empty."
    Private Const msgJobLocationEmpty As String = "Job Location path cannot be empty."
    Private Const msgJobLocationNotExist As String = "Job Location does not exist."
    Private Const msgOutputLocationEmpty As String = "Output Location path cannot be empty."
    Private Const msgOutputLocationNotExist As String = "Output Location does not exist."
    Private Const msgAssemblyTemplateEmpty As String = "Assembly Template path cannot be empty."
    Private Const msgAssemblyTemplateNotExist As String = "Assembly Template does not exist."

#End Region

#Region "Members"

    ''' <summary>
    ''' Maps a property name to its current messages. AddError creates a key only together with one
    ''' message, and ClearErrors removes the key entirely. So a key that is present always means
    ''' that property is invalid, and HasErrors only has to test for any key.
    ''' </summary>
    Private _errors As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Optional check run on an accepted assembly template path. It stays Nothing when the
    ''' parameterless constructor is used, and then UpdateMetricUnitInformation returns at once.
    ''' </summary>
    Private ReadOnly _checkIsMetric As Func(Of String, Boolean)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Default is an empty string. The change callback does not run for this default, which is why
    ''' the constructors call ValidateAssemblyTemplate themselves.
    ''' </summary>
    Public Shared ReadOnly AssemblyTemplateProperty As DependencyProperty = DependencyProperty.Register("AssemblyTemplate", GetType(String), GetType(GeneralTabViewModel), New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnAssemblyTemplateChanged)))

    Public Property AssemblyTemplate As String
        Get
            Return CStr(GetValue(AssemblyTemplateProperty))
        End Get
        Set(ByVal value As String)
            SetValue(AssemblyTemplateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsAutoAssembleProperty As DependencyProperty = DependencyProperty.Register("IsAutoAssemble", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(True))

    Public Property IsAutoAssemble As Boolean
        Get
            Return CBool(GetValue(IsAutoAssembleProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsAutoAssembleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each change runs OnJobLocationChanged. An empty value or a directory that does not exist
    ''' leaves an error under the name JobLocation.
    ''' </summary>
    Public Shared ReadOnly JobLocationProperty As DependencyProperty = DependencyProperty.Register("JobLocation", GetType(String), GetType(GeneralTabViewModel), New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnJobLocationChanged)))

    Public Property JobLocation As String
        Get
            Return CStr(GetValue(JobLocationProperty))
        End Get
        Set(ByVal value As String)
            SetValue(JobLocationProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default "*Job Name*" is placeholder text, not a real name. OnOutputNameChanged only
    ''' rejects empty values, so the placeholder counts as valid.
    ''' </summary>
    Public Shared ReadOnly OutputNameProperty As DependencyProperty = DependencyProperty.Register("OutputName", GetType(String), GetType(GeneralTabViewModel), New PropertyMetadata("*Job Name*", New PropertyChangedCallback(AddressOf OnOutputNameChanged)))

    Public Property OutputName As String
        Get
            Return CStr(GetValue(OutputNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(OutputNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' OutputNameCustomCommand_Execute reads this flag to choose between the placeholder and a copy
    ''' of JobName. It has no callback, so changing it alone does not touch OutputName.
    ''' </summary>
    Public Shared ReadOnly IsOutPutNameCustomProperty As DependencyProperty = DependencyProperty.Register("IsOutPutNameCustom", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsOutPutNameCustom As Boolean
        Get
            Return CBool(GetValue(IsOutPutNameCustomProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsOutPutNameCustomProperty, value)
        End Set
    End Property

    Public Shared ReadOnly EmailRecipientProperty As DependencyProperty = DependencyProperty.Register("EmailRecipient", GetType(String), GetType(GeneralTabViewModel), New PropertyMetadata(String.Empty))

    Public Property EmailRecipient As String
        Get
            Return CStr(GetValue(EmailRecipientProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EmailRecipientProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The empty default is not validated by WPF, so the constructors call ValidateJobName to flag
    ''' it at once.
    ''' </summary>
    Public Shared ReadOnly JobNameProperty As DependencyProperty = DependencyProperty.Register("JobName", GetType(String), GetType(GeneralTabViewModel), New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnJobNameChanged)))

    Public Property JobName As String
        Get
            Return CStr(GetValue(JobNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(JobNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The "*Job Folder*" default is the same literal that OnOutputLocationChanged accepts, so the
    ''' placeholder passes validation even though it is not a directory.
    ''' </summary>
    Public Shared ReadOnly OutputLocationProperty As DependencyProperty = DependencyProperty.Register("OutputLocation", GetType(String), GetType(GeneralTabViewModel), New PropertyMetadata("*Job Folder*", New PropertyChangedCallback(AddressOf OnOutputLocationChanged)))

    Public Property OutputLocation As String
        Get
            Return CStr(GetValue(OutputLocationProperty))
        End Get
        Set(ByVal value As String)
            SetValue(OutputLocationProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' OutputLocationCustomCommand_Execute reads this flag. Like IsOutPutNameCustom, it has no
    ''' callback of its own.
    ''' </summary>
    Public Shared ReadOnly IsOutPutLocationCustomProperty As DependencyProperty = DependencyProperty.Register("IsOutPutLocationCustom", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsOutPutLocationCustom As Boolean
        Get
            Return CBool(GetValue(IsOutPutLocationCustomProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsOutPutLocationCustomProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This Boolean option, like the other flags and text fields registered without a callback, is
    ''' only stored. Nothing in this class validates it or reacts when it changes.
    ''' </summary>
    Public Shared ReadOnly IsDWFProperty As DependencyProperty = DependencyProperty.Register("IsDWF", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsDWF As Boolean
        Get
            Return CBool(GetValue(IsDWFProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsDWFProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsDWFxProperty As DependencyProperty = DependencyProperty.Register("IsDWFx", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsDWFx As Boolean
        Get
            Return CBool(GetValue(IsDWFxProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsDWFxProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsPDFProperty As DependencyProperty = DependencyProperty.Register("IsPDF", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsPDF As Boolean
        Get
            Return CBool(GetValue(IsPDFProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsPDFProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsSolveOnLspRemoteProperty As DependencyProperty = DependencyProperty.Register("IsSolveOnLspRemote", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsSolveOnLspRemote As Boolean
        Get
            Return CBool(GetValue(IsSolveOnLspRemoteProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSolveOnLspRemoteProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsJobPriorityHighProperty As DependencyProperty = DependencyProperty.Register("IsJobPriorityHigh", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsJobPriorityHigh As Boolean
        Get
            Return CBool(GetValue(IsJobPriorityHighProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsJobPriorityHighProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ClientNameProperty As DependencyProperty = DependencyProperty.Register("ClientName", GetType(String), GetType(GeneralTabViewModel), New PropertyMetadata(String.Empty))

    Public Property ClientName As String
        Get
            Return CStr(GetValue(ClientNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ClientNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ProjectAddressProperty As DependencyProperty = DependencyProperty.Register("ProjectAddress", GetType(String), GetType(GeneralTabViewModel), New PropertyMetadata(String.Empty))

    Public Property ProjectAddress As String
        Get
            Return CStr(GetValue(ProjectAddressProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ProjectAddressProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SubdivisionProperty As DependencyProperty = DependencyProperty.Register("Subdivision", GetType(String), GetType(GeneralTabViewModel), New PropertyMetadata(String.Empty))

    Public Property Subdivision As String
        Get
            Return CStr(GetValue(SubdivisionProperty))
        End Get
        Set(ByVal value As String)
            SetValue(SubdivisionProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LotNumberProperty As DependencyProperty = DependencyProperty.Register("LotNumber", GetType(String), GetType(GeneralTabViewModel), New PropertyMetadata(String.Empty))

    Public Property LotNumber As String
        Get
            Return CStr(GetValue(LotNumberProperty))
        End Get
        Set(ByVal value As String)
            SetValue(LotNumberProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsFBXProperty As DependencyProperty = DependencyProperty.Register("IsFBX", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsFBX As Boolean
        Get
            Return CBool(GetValue(IsFBXProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsFBXProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsIFCProperty As DependencyProperty = DependencyProperty.Register("IsIFC", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsIFC As Boolean
        Get
            Return CBool(GetValue(IsIFCProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsIFCProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsConnectProperty As DependencyProperty = DependencyProperty.Register("IsConnect", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsConnect As Boolean
        Get
            Return CBool(GetValue(IsConnectProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsConnectProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsMirrorProjectProperty As DependencyProperty = DependencyProperty.Register("IsMirrorProject", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsMirrorProject As Boolean
        Get
            Return CBool(GetValue(IsMirrorProjectProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsMirrorProjectProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsSolveRoutinesProperty As DependencyProperty = DependencyProperty.Register("IsSolveRoutines", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsSolveRoutines As Boolean
        Get
            Return CBool(GetValue(IsSolveRoutinesProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSolveRoutinesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsUploadToCloudProperty As DependencyProperty = DependencyProperty.Register("IsUploadToCloud", GetType(Boolean), GetType(GeneralTabViewModel), New PropertyMetadata(False))

    Public Property IsUploadToCloud As Boolean
        Get
            Return CBool(GetValue(IsUploadToCloudProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsUploadToCloudProperty, value)
        End Set
    End Property

#End Region

#Region "ICommand"

    ''' <summary>
    ''' The getter builds a new RelayCommand on every read, so each query of the property returns a
    ''' fresh instance. CanExecute always returns True.
    ''' </summary>
    Public ReadOnly Property SelectJobLocationCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf SelectJobLocationsCommand_Execute, AddressOf SelectJobLocationsCommand_CanExecute)
        End Get
    End Property

    Private Function SelectJobLocationsCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub SelectJobLocationsCommand_Execute()
        ' Seeding SelectedPath with the current JobLocation opens the dialog there. Only an OK
        ' result writes back, and that assignment is validated by OnJobLocationChanged.
        Dim browser As New System.Windows.Forms.FolderBrowserDialog
        browser.SelectedPath = JobLocation
        Dim result = browser.ShowDialog()
        If result = Forms.DialogResult.OK Then JobLocation = browser.SelectedPath
    End Sub

    Public ReadOnly Property SelectAssemblyTemplateCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf SelectAssemblyTemplateCommand_Execute, AddressOf SelectAssemblyTemplateCommand_CanExecute)
        End Get
    End Property

    Private Function SelectAssemblyTemplateCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub SelectAssemblyTemplateCommand_Execute()
        ' No starting directory is set. The filter limits picks to .rvt files, but both validators
        ' still check the extension because AssemblyTemplate can also be set directly or through a
        ' binding.
        Dim fileSelection = New System.Windows.Forms.OpenFileDialog
        fileSelection.Title = "Select Assembly Template .rvt File"
        fileSelection.Filter = "Revit Project Files (*.rvt)|*.rvt"

        Dim result = fileSelection.ShowDialog()
        ' Assigning the path runs OnAssemblyTemplateChanged, which validates it and, when it is
        ' accepted, updates the metric-unit setting.
        If result = Forms.DialogResult.OK Then AssemblyTemplate = fileSelection.FileName
    End Sub

    Public ReadOnly Property SelectOutputLocationCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf SelectOutputLocationsCommand_Execute, AddressOf SelectOutputLocationsCommand_CanExecute)
        End Get
    End Property

    Private Function SelectOutputLocationsCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub SelectOutputLocationsCommand_Execute()
        Dim browser As New System.Windows.Forms.FolderBrowserDialog
        ' While IsOutPutLocationCustom is off, OutputLocation holds the "*Job Folder*"
        ' placeholder, and that is what the dialog receives as its starting path.
        browser.SelectedPath = OutputLocation
        Dim result = browser.ShowDialog()
        ' The chosen folder replaces the current value and is validated by
        ' OnOutputLocationChanged. IsOutPutLocationCustom is not changed here.
        If result = Forms.DialogResult.OK Then OutputLocation = browser.SelectedPath
    End Sub

#End Region

#Region "Commands - Checkboxes"

    Public ReadOnly Property OutputNameCustomCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf OutputNameCustomCommand_Execute, AddressOf OutputNameCustomCommand_CanExecute)
        End Get
    End Property

    Private Function OutputNameCustomCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Executes "Custom Output Name" checkbox behavior.
    ''' </summary>
    Private Sub OutputNameCustomCommand_Execute(ByVal obj As Object)
        ' The flag is read as it stands when the command runs: False restores the "*Job Name*"
        ' placeholder and True copies the current JobName. For example, with JobName "Tower A" the
        ' custom case sets OutputName to "Tower A". With an empty JobName it sets an empty
        ' OutputName, which OnOutputNameChanged flags. The copy is made once, so later JobName
        ' edits do not follow it.
        If Not IsOutPutNameCustom Then OutputName = "*Job Name*" Else OutputName = JobName
    End Sub

    Public ReadOnly Property OutputLocationCustomCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf OutputLocationCustomCommand_Execute, AddressOf OutputLocationCustomCommand_CanExecute)
        End Get
    End Property

    Private Function OutputLocationCustomCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Executes "Custom Output Location" checkbox behavior.
    ''' </summary>
    Private Sub OutputLocationCustomCommand_Execute(ByVal obj As Object)
        ' Same pattern as the output name: False restores the "*Job Folder*" placeholder and True
        ' copies JobLocation once. If JobLocation is empty or missing at that moment, the copy
        ' produces an OutputLocation error.
        If Not IsOutPutLocationCustom Then OutputLocation = "*Job Folder*" Else OutputLocation = JobLocation
    End Sub

#End Region

#Region "Initialization"

    ''' <summary>
    ''' JobLocation, AssemblyTemplate and JobName all default to empty strings, so these calls leave
    ''' three errors and HasErrors is True from the start. With this constructor _checkIsMetric
    ''' stays Nothing.
    ''' </summary>
    Sub New()
        ValidateJobLocation(JobLocation)
        ValidateAssemblyTemplate(AssemblyTemplate)
        ValidateJobName(JobName)
    End Sub

    Public Sub New(checkIsMetric As Func(Of String, Boolean))
        ' The check is stored before validation runs. ValidateAssemblyTemplate never calls
        ' UpdateMetricUnitInformation, so the metric setting is first updated only when
        ' AssemblyTemplate later changes to an accepted .rvt path.
        _checkIsMetric = checkIsMetric

        ValidateJobLocation(JobLocation)
        ValidateAssemblyTemplate(AssemblyTemplate)
        ValidateJobName(JobName)
    End Sub

    ''' <summary>
    ''' Check entered Job Location string.
    ''' </summary>
    ''' <param name="currentJobLocation"></param>
    Private Sub ValidateJobLocation(ByVal currentJobLocation As String)
        ' Same rules as OnJobLocationChanged: an empty value gets the empty message, an existing
        ' directory clears the error, and anything else gets the not-exist message.
        If String.IsNullOrEmpty(currentJobLocation) Then
            AddError("JobLocation", msgJobLocationEmpty)
        Else
            If Directory.Exists(currentJobLocation) Then
                ClearErrors("JobLocation")
            Else
                AddError("JobLocation", msgJobLocationNotExist)
            End If
        End If
    End Sub

    Private Sub ValidateAssemblyTemplate(ByVal currentAssemblyTemplate As String)
        If String.IsNullOrEmpty(currentAssemblyTemplate) Then
            AddError("AssemblyTemplate", msgAssemblyTemplateEmpty)
            Exit Sub
        End If

        ' A path is accepted only if the file exists and its extension is .rvt in any letter case.
        ' An existing .txt file, for example, still gets the not-exist message.
        If File.Exists(currentAssemblyTemplate) AndAlso String.Equals(Path.GetExtension(currentAssemblyTemplate), ".rvt", StringComparison.OrdinalIgnoreCase) Then
            ClearErrors("AssemblyTemplate")
            Return
        End If

        AddError("AssemblyTemplate", msgAssemblyTemplateNotExist)
    End Sub

    Private Sub ValidateJobName(currentJobName As String)
        ' Only emptiness is checked, so any non-empty name, even one made only of spaces, clears
        ' the JobName error.
        If String.IsNullOrEmpty(currentJobName) Then
            AddError("JobName", msgJobNameEmpty)
            Exit Sub
        End If

        ClearErrors("JobName")
    End Sub

    ''' <summary>
    ''' Runs whenever AssemblyTemplate changes, whether from the file dialog, a binding or code.
    ''' </summary>
    Private Shared Sub OnAssemblyTemplateChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim newAssemblyTemplate As String = CStr(e.NewValue)
        Dim currentViewModel As GeneralTabViewModel = DirectCast(d, GeneralTabViewModel)

        If String.IsNullOrEmpty(newAssemblyTemplate) Then
            currentViewModel.AddError("AssemblyTemplate", msgAssemblyTemplateEmpty)
        Else
            ' Uses the same existence and extension test as ValidateAssemblyTemplate. Only this
            ' accepted branch calls UpdateMetricUnitInformation, so a rejected path leaves the
            ' previous metric setting in place.
            If File.Exists(newAssemblyTemplate) AndAlso String.Equals(Path.GetExtension(newAssemblyTemplate), ".rvt", StringComparison.OrdinalIgnoreCase) Then
                currentViewModel.ClearErrors("AssemblyTemplate")
                currentViewModel.UpdateMetricUnitInformation(newAssemblyTemplate)
            Else
                currentViewModel.AddError("AssemblyTemplate", msgAssemblyTemplateNotExist)
            End If

            ' PropertyChanged is raised for both the accepted and the rejected branch, but not
            ' when the value becomes empty. In that case only the errors are updated.
            currentViewModel.RaisePropertyChanged("AssemblyTemplate")
        End If
    End Sub

    Private Sub UpdateMetricUnitInformation(newAssemblyTemplate As String)
        ' Without an injected check, the metric setting is left as it is.
        If _checkIsMetric Is Nothing Then Exit Sub

        ' Any exception from the check is caught and ignored. IsMetricUnitForMultifamilySolve then
        ' keeps its earlier value, and nothing is added to _errors.
        Try
            MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve = _checkIsMetric.Invoke(newAssemblyTemplate)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub OnJobLocationChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim newJobLocation As String = CStr(e.NewValue)
        Dim currentViewModel As GeneralTabViewModel = DirectCast(d, GeneralTabViewModel)

        If String.IsNullOrEmpty(newJobLocation) Then
            currentViewModel.AddError("JobLocation", msgJobLocationEmpty)
        Else
            ' Only existence is tested here. Unlike OnAssemblyTemplateChanged, no PropertyChanged
            ' is raised for JobLocation.
            If Directory.Exists(newJobLocation) Then
                currentViewModel.ClearErrors("JobLocation")
            Else
                currentViewModel.AddError("JobLocation", msgJobLocationNotExist)
            End If
        End If
    End Sub

    Private Shared Sub OnJobNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim newJobName As String = CStr(e.NewValue)
        Dim currentViewModel As GeneralTabViewModel = DirectCast(d, GeneralTabViewModel)
        ' Mirrors ValidateJobName: only an empty value is rejected.
        If String.IsNullOrEmpty(newJobName) Then
            currentViewModel.AddError("JobName", msgJobNameEmpty)
        Else
            currentViewModel.ClearErrors("JobName")
        End If
    End Sub

    Private Shared Sub OnOutputLocationChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim newOutputLocation As String = CStr(e.NewValue)
        Dim currentViewModel As GeneralTabViewModel = DirectCast(d, GeneralTabViewModel)

        If String.IsNullOrEmpty(newOutputLocation) Then
            currentViewModel.AddError("OutputLocation", msgOutputLocationEmpty)
        Else
            ' The literal "*Job Folder*" is accepted alongside real directories, so the
            ' placeholder set by OutputLocationCustomCommand_Execute shows no error. Other text,
            ' such as a mistyped path, gets the not-exist message.
            If Directory.Exists(newOutputLocation) OrElse newOutputLocation = "*Job Folder*" Then
                currentViewModel.ClearErrors("OutputLocation")
            Else
                currentViewModel.AddError("OutputLocation", msgOutputLocationNotExist)
            End If
        End If
    End Sub

    Private Shared Sub OnOutputNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim newOutputName As String = CStr(e.NewValue)
        Dim currentViewModel As GeneralTabViewModel = DirectCast(d, GeneralTabViewModel)

        ' Only emptiness is checked, so the "*Job Name*" placeholder and any other text are valid.
        If String.IsNullOrEmpty(newOutputName) Then
            currentViewModel.AddError("OutputName", msgOutputNameEmpty)
        Else
            currentViewModel.ClearErrors("OutputName")
        End If
    End Sub

#End Region

#Region "Errors"

    ''' <summary>
    ''' Each property keeps only its latest message. Going from an empty path to a missing path
    ''' replaces the earlier message. A repeated message is not added
    ''' twice, and in that case ErrorsChanged is not raised.
    ''' </summary>
    Private Sub AddError(ByVal propertyName As String, ByVal errorMessage As String)
        ' Add error to list
        If Not _errors.ContainsKey(propertyName) Then _errors(propertyName) = New List(Of String)
        ' The list can hold a message only if it was added here. Clearing before adding means
        ' GetErrors never returns two messages for one property.
        If Not _errors(propertyName).Contains(errorMessage) Then
            _errors(propertyName).Clear()
            _errors(propertyName).Add(errorMessage)
            ' The event carries the property name, so WPF queries GetErrors again only for
            ' bindings to that property.
            RaiseEvent ErrorsChanged(Me, New System.ComponentModel.DataErrorsChangedEventArgs(propertyName))
        End If
    End Sub

    Private Sub ClearErrors(ByVal propertyName As String)
        ' Remove error from list
        If _errors.ContainsKey(propertyName) Then
            ' Removing the key, rather than emptying its list, is what lets HasErrors rely on
            ' _errors.Any(). The event is raised only when there was an entry to remove.
            _errors.Remove(propertyName)
            RaiseEvent ErrorsChanged(Me, New System.ComponentModel.DataErrorsChangedEventArgs(propertyName))
        End If
    End Sub


#End Region

#Region "Implements INotifyDataErrorInfo"

    Public Event ErrorsChanged As EventHandler(Of DataErrorsChangedEventArgs) Implements INotifyDataErrorInfo.ErrorsChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Within this class it is called only from OnAssemblyTemplateChanged. The other properties are
    ''' dependency properties and notify WPF through the property system instead.
    ''' </summary>
    Public Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public ReadOnly Property HasErrors As Boolean Implements INotifyDataErrorInfo.HasErrors
        Get
            ' True while any property has a recorded message. After construction this covers
            ' JobLocation, AssemblyTemplate and JobName until each receives a valid value.
            Return _errors.Any()
        End Get
    End Property

    Public Function GetErrors(ByVal propertyName As String) As IEnumerable Implements INotifyDataErrorInfo.GetErrors
        ' Returns the stored list itself, which holds a single message. A name with no current
        ' error, or one never validated, gets a new empty list.
        If _errors.ContainsKey(propertyName) Then Return _errors(propertyName)

        Return New List(Of String)()
    End Function

#End Region

End Class
End Namespace
