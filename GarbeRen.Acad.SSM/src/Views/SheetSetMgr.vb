' Code-behind for three WPF dialogs. Each dialog binds to itself by setting DataContext to Me,
' keeps its state in dependency properties and exposes RelayCommand-based commands whose
' can-execute checks drive the buttons. EditSheet works on a second SheetModel built from the
' sheet passed in and allows OK only when number and title are filled in and differ from the
' original. PublishDialog collects a target folder, a file name, output format flags and an
' optional server dispatch queue, and validates the folder and name before OK. SelectSheets loads
' the current project's sheet tree from an XML file beside the project file and lets a subset
' click select or clear all of its sheets.
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.Aec.Project
Imports GarbeRen.Common
Imports GarbeRen.Common.GarbeRenXml
Imports GarbeRen.Logging
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.SSM.Helpers
Imports GarbeRen.Acad.SSM.Models

Namespace Views
    Public Class EditSheet

        ''' <summary>
        ''' The getter builds a new RelayCommand on every read. Each time WPF requeries the command,
        ''' OkCommand_CanExecute runs again and also rewrites ErrorMessage, so the message on screen
        ''' follows the latest check.
        ''' </summary>
        Public ReadOnly Property OkCommand() As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property
        Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
            ' If either field is empty, the user gets a prompt and OK stays disabled. A missing
            ' field is reported before the unchanged-values check below.
            If (String.IsNullOrEmpty(NewSheet.SheetNumber) OrElse String.IsNullOrEmpty(NewSheet.SheetTitle)) Then
                ErrorMessage = "Please specify Sheet Number and Title."
                Return False
            End If
            ' When neither value has changed, OK is disabled without a message. For example,
            ' original "A101"/"Plan" against new "A101"/"Plan" gives False, while changing the
            ' title to "Plan 2" gives True. Only number and title are compared.
            If (NewSheet.SheetNumber = OriginalSheet.SheetNumber AndAlso NewSheet.SheetTitle = OriginalSheet.SheetTitle) Then
                ErrorMessage = ""
                Return False
            End If
            ErrorMessage = ""
            Return True
        End Function
        Private Sub OkCommand_Execute(ByVal obj As Object)
            ' WPF accepts a DialogResult assignment only on a window opened with ShowDialog and
            ' throws InvalidOperationException otherwise, so these dialogs must be shown modally.
            ' The caller then sees True from ShowDialog.
            Me.DialogResult = True
            Me.Close()
        End Sub

        Public ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property
        Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function
        Private Sub CancelCommand_Execute(ByVal obj As Object)
            ' Closes without setting DialogResult, so ShowDialog returns False to the caller.
            Me.Close()
        End Sub

        ''' <summary>
        ''' The passed sheet is kept as OriginalSheet for the change check. NewSheet is a separate
        ''' SheetModel instance built from what SheetTools.GetSheet returns for it, and it is the
        ''' object the form edits. DataContext is set last, so the first binding pass already sees
        ''' both sheets.
        ''' </summary>
        Public Sub New(ByVal sh As SheetModel)
            InitializeComponent()
            Me.OriginalSheet = sh
            Me.NewSheet = New SheetModel(SheetTools.GetSheet(sh))
            Me.DataContext = Me
        End Sub

        ' ErrorMessage
        Public Shared Shadows ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.
            Register("ErrorMessage", GetType(String), GetType(EditSheet))
        ''' <summary>
        ''' Bound by the view to show validation text. Only the can-execute checks write to it.
        ''' </summary>
        Public Property ErrorMessage() As String
            Get
                Return CStr(GetValue(ErrorMessageProperty))
            End Get
            Set(ByVal value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property
        Public Shared Shadows ReadOnly OriginalSheetProperty As DependencyProperty = DependencyProperty.
            Register("OriginalSheet", GetType(SheetModel), GetType(EditSheet))
        Public Property OriginalSheet() As SheetModel
            Get
                Return CType(GetValue(OriginalSheetProperty), SheetModel)
            End Get
            Set(ByVal value As SheetModel)
                SetValue(OriginalSheetProperty, value)
            End Set
        End Property
        Public Shared Shadows ReadOnly NewSheetProperty As DependencyProperty = DependencyProperty.
            Register("NewSheet", GetType(SheetModel), GetType(EditSheet))
        ''' <summary>
        ''' The working copy that the edit fields bind to. The caller reads the entered number and
        ''' title from here after OK.
        ''' </summary>
        Public Property NewSheet() As SheetModel
            Get
                Return CType(GetValue(NewSheetProperty), SheetModel)
            End Get
            Set(ByVal value As SheetModel)
                SetValue(NewSheetProperty, value)
            End Set
        End Property

        Public lspecFile As String
    End Class


    Public Class PublishDialog

        Public ReadOnly Property OkCommand() As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Checks run in a fixed order and the first failure wins: location empty, location missing
        ''' on disk, name empty, then name invalid. For example, an existing "C:\Out" with an empty
        ''' name yields "Please specify Name."
        ''' </summary>
        Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
            Try
                If (String.IsNullOrEmpty(PublishLocation)) Then
                    ErrorMessage = "Please specify Location."
                    Return False
                End If

                ' The DirectoryInfo constructor throws on a malformed path. The Catch below turns
                ' that into a disabled OK with the exception text as the message.
                Dim dir As DirectoryInfo = New DirectoryInfo(PublishLocation)
                If (Not dir.Exists) Then
                    ErrorMessage = "Location '" & PublishLocation & "' does not exist."
                    Return False
                End If
                If (String.IsNullOrEmpty(PublishName)) Then
                    ErrorMessage = "Please specify Name."
                    Return False
                End If
                If (Not Tools.IsValidName(PublishName, False)) Then
                    ErrorMessage = "Invalid file name '" & PublishName & "'"
                    Return False
                End If
            Catch ex As Exception
                ' Failures are logged as warnings rather than rethrown, because this runs
                ' repeatedly during command requery.
                LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace), Nothing)
                ErrorMessage = ex.Message
                Return False
            End Try

            ErrorMessage = ""
            Return True
        End Function
        Private Sub OkCommand_Execute(ByVal obj As Object)
            Me.DialogResult = True
            Me.Close()
        End Sub

        Public ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property
        Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function
        Private Sub CancelCommand_Execute(ByVal obj As Object)
            Me.Close()
        End Sub

        Public ReadOnly Property PublishOnServerCommand() As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf PublishOnServerCommand_Execute, AddressOf PublishOnServerCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Enabled only when the configured dispatch queue folder exists. A null or invalid
        ''' DispatchQueue makes DirectoryInfo throw; that exception is logged, and the code then
        ''' falls through to the disable path.
        ''' </summary>
        Private Function PublishOnServerCommand_CanExecute(ByVal obj As Object) As Boolean
            Try
                Dim dir As DirectoryInfo = New DirectoryInfo(DispatchQueue)
                If (dir.Exists) Then Return True
            Catch ex As Exception
                LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace), Nothing)

            End Try
            ' Clearing the flag keeps server publishing from staying switched on while the queue
            ' folder cannot be reached.
            PublishOnServer = False
            Return False
        End Function
        Private Sub PublishOnServerCommand_Execute(ByVal obj As Object)
        End Sub

        ''' <summary>
        ''' The strings start as empty strings rather than Nothing, so the validation and bindings
        ''' begin from a defined value. DWF output is on by default. The incoming list is wrapped in
        ''' a new ObservableCollection so the view can bind to it.
        ''' </summary>
        Public Sub New(ByVal _sheets As List(Of SheetModel))
            InitializeComponent()
            Me.PublishLocation = ""
            Me.PublishName = ""
            Me.NotifyEmailAddress = ""
            Me.OutputDWF = True
            Me.Sheets = New ObservableCollection(Of SheetModel)(_sheets)
            ' The queue folder comes from the server section of the Acad settings.
            ' PublishOnServerCommand_CanExecute tests this path for existence.
            Me.DispatchQueue = GarbeRen.Acad.Common.GarbeRenDefaults.GetAcadSetting(GarbeRen.Acad.Common.GarbeRenDefaults.ServerSectionName, GarbeRen.Acad.Common.GarbeRenDefaults.DispatchQueueFolderSettingName)
            Me.DataContext = Me
        End Sub

        ' ErrorMessage
        Public Shared Shadows ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.
            Register("ErrorMessage", GetType(String), GetType(PublishDialog))
        Public Property ErrorMessage() As String
            Get
                Return CStr(GetValue(ErrorMessageProperty))
            End Get
            Set(ByVal value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property
        ' PublishLocation
        Public Shared Shadows ReadOnly PublishLocationProperty As DependencyProperty = DependencyProperty.
            Register("PublishLocation", GetType(String), GetType(PublishDialog))
        Public Property PublishLocation() As String
            Get
                Return CStr(GetValue(PublishLocationProperty))
            End Get
            Set(ByVal value As String)
                SetValue(PublishLocationProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Uses the Windows Forms folder picker. The location changes only when the user confirms
        ''' with OK, so cancelling keeps the current value. The next requery then validates the new
        ''' folder.
        ''' </summary>
        Private Sub Location_Click(sender As Object, e As RoutedEventArgs)
            Dim fd = New System.Windows.Forms.FolderBrowserDialog
            If fd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then PublishLocation = fd.SelectedPath
        End Sub
        ' PublishName
        Public Shared Shadows ReadOnly PublishNameProperty As DependencyProperty = DependencyProperty.
            Register("PublishName", GetType(String), GetType(PublishDialog))
        Public Property PublishName() As String
            Get
                Return CStr(GetValue(PublishNameProperty))
            End Get
            Set(ByVal value As String)
                SetValue(PublishNameProperty, value)
            End Set
        End Property
        ' OutputDWF
        Public Shared Shadows ReadOnly OutputDWFProperty As DependencyProperty = DependencyProperty.
            Register("OutputDWF", GetType(Boolean), GetType(PublishDialog))
        ''' <summary>
        ''' The three output flags are independent, and OkCommand_CanExecute does not check them.
        ''' </summary>
        Public Property OutputDWF() As Boolean
            Get
                Return CBool(GetValue(OutputDWFProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(OutputDWFProperty, value)
            End Set
        End Property
        ' OutputDWFx
        Public Shared Shadows ReadOnly OutputDWFxProperty As DependencyProperty = DependencyProperty.
            Register("OutputDWFx", GetType(Boolean), GetType(PublishDialog))
        Public Property OutputDWFx() As Boolean
            Get
                Return CBool(GetValue(OutputDWFxProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(OutputDWFxProperty, value)
            End Set
        End Property
        ' OutputPDF
        Public Shared Shadows ReadOnly OutputPDFProperty As DependencyProperty = DependencyProperty.
            Register("OutputPDF", GetType(Boolean), GetType(PublishDialog))
        Public Property OutputPDF() As Boolean
            Get
                Return CBool(GetValue(OutputPDFProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(OutputPDFProperty, value)
            End Set
        End Property
        ' Sheets
        Public Shared Shadows ReadOnly SheetsProperty As DependencyProperty = DependencyProperty.
            Register("Sheets", GetType(ObservableCollection(Of SheetModel)), GetType(PublishDialog))
        Public Property Sheets() As ObservableCollection(Of SheetModel)
            Get
                Return CType(GetValue(SheetsProperty), ObservableCollection(Of SheetModel))
            End Get
            Set(ByVal value As ObservableCollection(Of SheetModel))
                SetValue(SheetsProperty, value)
            End Set
        End Property
        ' PublishOnServer
        Public Shared Shadows ReadOnly PublishOnServerProperty As DependencyProperty = DependencyProperty.
            Register("PublishOnServer", GetType(Boolean), GetType(PublishDialog))
        ''' <summary>
        ''' Bound to the server option. PublishOnServerCommand_CanExecute forces it back to False
        ''' whenever the queue folder is unavailable.
        ''' </summary>
        Public Property PublishOnServer() As Boolean
            Get
                Return CBool(GetValue(PublishOnServerProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(PublishOnServerProperty, value)
            End Set
        End Property
        ' DispatchQueue
        Public Shared Shadows ReadOnly DispatchQueueProperty As DependencyProperty = DependencyProperty.
            Register("DispatchQueue", GetType(String), GetType(PublishDialog))
        Public Property DispatchQueue() As String
            Get
                Return CStr(GetValue(DispatchQueueProperty))
            End Get
            Set(ByVal value As String)
                SetValue(DispatchQueueProperty, value)
            End Set
        End Property
        ' NotifyEmailAddress
        Public Shared Shadows NotifyEmailAddressProperty As DependencyProperty = DependencyProperty.
            Register("NotifyEmailAddress", GetType(String), GetType(PublishDialog))
        Public Property NotifyEmailAddress() As String
            Get
                Return CStr(GetValue(NotifyEmailAddressProperty))
            End Get
            Set(ByVal value As String)
                SetValue(NotifyEmailAddressProperty, value)
            End Set
        End Property

        Public lspecFile As String
    End Class


    Public Class SelectSheets

        ''' <summary>
        ''' Runs under a wait cursor on the UI thread. Sheets is first reset to an empty subset
        ''' named "Root", so with no current project, or when no sheets come back, the tree shows
        ''' only that empty root.
        ''' </summary>
        Public Sub RefreshAll()
            Using New WaitCursor

                Sheets = New SubsetModel
                Sheets.Name = "Root"

                If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                    Dim fileInfo As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                    ' The XML file is expected in the same folder as the current project file, and
                    ' the path is built by plain concatenation with a backslash.
                    lspecFile = fileInfo.DirectoryName & "\garberen.xml"
                    CreateNewFileIfDontExist(lspecFile)
                    Dim xLspec As XDocument = XDocument.Load(lspecFile)
                    ' The active project is stored in prj alongside the loaded tree.
                    prj = ProjectTools.GetActiveProject()
                    If File.Exists(lspecFile) Then
                        Dim shs As SubsetModel = SheetTools.GetProjectSheets(xLspec, False)
                        ' A Nothing result leaves the empty Root in place instead of clearing the
                        ' binding.
                        If shs IsNot Nothing Then Sheets = shs
                    End If
                End If
            End Using
        End Sub
        Public ReadOnly Property SubsetClickCommand() As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf SubsetClickCommand_Execute, AddressOf SubsetClickCommand_CanExecute)
            End Get
        End Property
        Private Function SubsetClickCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' A subset click passes the subset's own IsSelected state down to all of its sheets. For
        ''' example, ticking a subset calls SelAllSheets(True) and unticking it calls
        ''' SelAllSheets(False). Arguments that are not a SubsetModel are ignored.
        ''' </summary>
        Private Sub SubsetClickCommand_Execute(ByVal obj As Object)
            If TypeOf obj Is SubsetModel Then
                Dim subset As SubsetModel = CType(obj, SubsetModel)
                If subset.IsSelected Then subset.SelAllSheets(True) Else subset.SelAllSheets(False)
            End If
        End Sub

        Public ReadOnly Property OkCommand() As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' OK is always enabled. After ShowDialog returns True, the caller reads the chosen sheets
        ''' from the Sheets tree.
        ''' </summary>
        Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function
        Private Sub OkCommand_Execute(ByVal obj As Object)
            Me.DialogResult = True
            Me.Close()
        End Sub

        Public ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property
        Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function
        Private Sub CancelCommand_Execute(ByVal obj As Object)
            Me.Close()
        End Sub

        ''' <summary>
        ''' RefreshAll runs after InitializeComponent but before DataContext is set, so the dialog
        ''' opens with the tree already loaded.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            RefreshAll()
            Me.DataContext = Me
        End Sub

        Public lspecFile As String
        Public prj As Project
        ' ErrorMessage
        Public Shared Shadows ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.
            Register("ErrorMessage", GetType(String), GetType(SelectSheets))
        Public Property ErrorMessage() As String
            Get
                Return CStr(GetValue(ErrorMessageProperty))
            End Get
            Set(ByVal value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property


        ' Sheets
        Public Shared Shadows ReadOnly SheetsProperty As DependencyProperty = DependencyProperty.
            Register("Sheets", GetType(SubsetModel), GetType(SelectSheets))
        ''' <summary>
        ''' Root of the bound sheet tree. RefreshAll replaces it wholesale, so any selection made
        ''' before a refresh is lost.
        ''' </summary>
        Public Property Sheets() As SubsetModel
            Get
                Return CType(GetValue(SheetsProperty), SubsetModel)
            End Get
            Set(ByVal value As SubsetModel)
                SetValue(SheetsProperty, value)
            End Set
        End Property

    End Class
End Namespace
