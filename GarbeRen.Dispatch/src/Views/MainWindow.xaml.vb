' Hosts the dispatch main window, whose constructor sets up license validation, migrates stored
' user settings and initializes logging before binding the window to itself. User settings in
' My.MySettings.Default are the shared state. The settings dialog writes them, and the new-job,
' folder and refresh commands read them. Each ICommand property pairs an Execute handler with a
' CanExecute check, and several checks disable actions until the configured queue or job folder
' exists. Most actions end in RefreshAll, which hands the queue folder to the remote monitor
' control and reloads it.
Imports System.DirectoryServices.ActiveDirectory
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Common
Imports GarbeRen.Common.QLM
Imports GarbeRen.Common.Views
Imports GarbeRen.Dispatch.Helpers
Imports GarbeRen.Dispatch.Views
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Configuration

Namespace Views
Public Class DispatchWindow
    ''' <summary>
    ''' Created in New from QlmSettingsFilePath and passed unchanged to the About dialog; it is
    ''' Nothing until the constructor runs.
    ''' </summary>
    Private lv As LicenseValidator = Nothing
    ''' <summary>
    ''' Only a file name; New combines it with the folder of the executing assembly to build
    ''' QlmSettingsFilePath.
    ''' </summary>
    Private QlmSettingsFileName As String = "GarbeRen Dispatch 1.0.lw.xml"
    ''' <summary>
    ''' Stays empty until the constructor fills it, so anything using it must run after New.
    ''' </summary>
    Private QlmSettingsFilePath As String = ""
    ''' <summary>
    ''' Registered as a dependency property so bindings see changes made at startup and after the
    ''' settings dialog is accepted.
    ''' </summary>
    Public Shared ReadOnly GarbeRenPlatformProperty As DependencyProperty = DependencyProperty.Register(NameOf(GarbeRenPlatform), GetType(GarbeRenPlatform), GetType(DispatchWindow))

    Public Property GarbeRenPlatform As GarbeRenPlatform
        Get
            Return GetValue(GarbeRenPlatformProperty)
        End Get
        Set(value As GarbeRenPlatform)
            SetValue(GarbeRenPlatformProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The first queue refresh waits for Loaded so that ucRemoteMonitor exists and is in the visual
    ''' tree.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        RefreshAll()
    End Sub


    ''' <summary>
    ''' The queue folder is re-read from settings on every call, so a folder changed in the settings
    ''' dialog applies on the next refresh. Failures such as an unreachable share are shown and
    ''' logged instead of thrown, so calling command handlers carry on.
    ''' </summary>
    Private Sub RefreshAll()

        Logger.LogDebug($"{NameOf(MainWindow)}.{NameOf(RefreshAll)}")

        Try
            ucRemoteMonitor.DispatchQueue = My.MySettings.Default.DispatchQueueFolder
            ucRemoteMonitor.RefreshAll()
        Catch ex As Exception
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("refreshing queue folders. Please check your connection to the dispatch queue.")
            Logger.LogError(NameOf(RefreshAll), ex)
        End Try

    End Sub

    ''' <summary>
    ''' Every read of this property builds a new RelayCommand; the same pattern is used by all
    ''' command properties below.
    ''' </summary>
    Public ReadOnly Property AboutCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AboutCommand_Execute, AddressOf AboutCommand_CanExecute)
        End Get
    End Property

    Private Function AboutCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub AboutCommand_Execute(obj As Object)
        Logger.LogEvent("General - About")
        Logger.LogDebug($"{NameOf(MainWindow)}.{NameOf(AboutCommand_Execute)}")

        Dim wVer = Assembly.GetExecutingAssembly().GetName().Version.ToString()
        wVer = wVer.Substring(0, wVer.LastIndexOf("."))

        ' Default release-notes location, replaced according to the platform stored in settings;
        ' the Revit branch keeps the same default.
        Dim releaseNotesUrl = "https://help.vendor.example/garberen/release-notes/"
        If My.MySettings.Default.GarbeRenPlatform = GarbeRenPlatform.AutoCad Then
            releaseNotesUrl = "https://help.vendor.example/garberenaca/release-notes/"
        ElseIf My.MySettings.Default.GarbeRenPlatform = GarbeRenPlatform.Revit Then
            releaseNotesUrl = "https://help.vendor.example/garberen/release-notes/"
        End If

        Dim frm As New About(lv, wVer, QlmSettingsFilePath, releaseNotesUrl, False)
        frm.ShowDialog()

    End Sub

    Public ReadOnly Property SettingsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SettingsCommand_Execute, AddressOf SettingsCommand_CanExecute)
        End Get
    End Property

    Private Function SettingsCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Settings are written only when the dialog returns True. A False or missing result leaves
    ''' every stored value untouched. After saving, RefreshAll reloads the monitor with the possibly
    ''' new queue folder.
    ''' </summary>
    Private Sub SettingsCommand_Execute(obj As Object)
        Logger.LogEvent("General - Settings")
        Logger.LogDebug($"{NameOf(MainWindow)}.{NameOf(SettingsCommand_Execute)}")

        Dim frm As New Settings
        Dim wResult = frm.ShowDialog.GetValueOrDefault(False)
        If wResult Then

            ' AutoCAD wins when the dialog reports both platforms and is also the fallback when it
            ' reports neither.
            If (frm.IsAutoCAD) Then My.MySettings.Default.GarbeRenPlatform = GarbeRenPlatform.AutoCad Else If (frm.IsRevit) Then My.MySettings.Default.GarbeRenPlatform = GarbeRenPlatform.Revit Else My.MySettings.Default.GarbeRenPlatform = GarbeRenPlatform.AutoCad
            ' Copied into the dependency property so bound UI follows the newly chosen platform.
            GarbeRenPlatform = My.MySettings.Default.GarbeRenPlatform

            My.MySettings.Default.DispatchQueueFolder = frm.DispatchQueueFolder
            My.MySettings.Default.DefaultJobLocation = frm.DefaultJobLocation
            My.MySettings.Default.DefaultOutputDWF = frm.DefaultOutputDWF
            My.MySettings.Default.DefaultOutputDWFx = frm.DefaultOutputDWFx
            My.MySettings.Default.DefaultOutputPDF = frm.DefaultOutputPDF
            My.MySettings.Default.DefaultNotifyEmailAddress = frm.DefaultNotifyEmailAddress
            My.MySettings.Default.SendNewJobEmail = frm.SendNewJobEmail
            ' Email server settings.
            My.MySettings.Default.EmailServerName = frm.EmailServerName
            My.MySettings.Default.EmailPort = frm.EmailPort
            My.MySettings.Default.EmailAddress = frm.EmailAddress
            My.MySettings.Default.EmailPassword = frm.EmailPassword
            My.MySettings.Default.EmailUseSSL = frm.EmailUseSSL

            ' Without Save the new values would last only for this session.
            My.MySettings.Default.Save()
            RefreshAll()
        End If

    End Sub

    Public ReadOnly Property NewLotJobCommand As ICommand
        Get
            Return New RelayCommand(AddressOf NewLotJobCommand_Execute, AddressOf NewLotJobCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' The lot-job command stays disabled unless both the queue folder and the default job folder
    ''' exist on disk.
    ''' </summary>
    Private Function NewLotJobCommand_CanExecute(obj As Object) As Boolean
        If Not IO.Directory.Exists(My.MySettings.Default.DispatchQueueFolder) Then Return False
        If Not IO.Directory.Exists(My.MySettings.Default.DefaultJobLocation) Then Return False
        Return True
    End Function

    Private Sub NewLotJobCommand_Execute(obj As Object)
        Logger.LogEvent("Solve - Lot Job")
        Logger.LogDebug($"{NameOf(MainWindow)}.{NameOf(NewLotJobCommand_Execute)}")
        ' The lot dialog shows its expanded FBX options only when Revit is the configured
        ' platform.
        Dim expandFBXFunction As Boolean = False
        If My.MySettings.Default.GarbeRenPlatform = GarbeRenPlatform.Revit Then
            expandFBXFunction = True
        End If
        ' The dialog is preloaded with the stored defaults so the user edits them rather than
        ' entering them again.
        Dim frm As New SolveLot(True, expandFBXFunction)
        frm.OutputDWF = My.MySettings.Default.DefaultOutputDWF
        frm.OutputDWFx = My.MySettings.Default.DefaultOutputDWFx
        frm.OutputPDF = My.MySettings.Default.DefaultOutputPDF
        frm.NotifyEmailAddress = My.MySettings.Default.DefaultNotifyEmailAddress
        frm.JobLocation = My.MySettings.Default.DefaultJobLocation
        frm.DispatchQueue = My.MySettings.Default.DispatchQueueFolder
        ' Jobs from this tool always go to the server queue at normal priority, and the user can
        ' change them in the dialog.
        frm.SolveOnServer = True
        frm.JobPriority = JobPriority.Normal
        ' GetValueOrDefault(False) treats a dialog closed without a result the same as Cancel.
        Dim wResult = frm.ShowDialog().GetValueOrDefault(False)
        If wResult Then

            Try
                ' The note must appear in the queue under a name built from the job id; for JobId
                ' 42 and queue Q the check expects "Q\garberen.dispatch.note.42.xml". A missing
                ' file is turned into an exception so both failure kinds share one logging path.
                ' They are logged as a warning, not shown to the user, and the email step still
                ' runs.
                DispatchTools.CreateLotDispatchNote(frm, frm.JobPriority)
                If Not IO.File.Exists(frm.DispatchQueue & "\garberen.dispatch.note." & frm.JobId & ".xml") Then Throw New Exception("Dispatch note was not created successfully.")
            Catch ex As Exception
                Logger.LogWarning(ex)
                ' The trace records the dialog values for diagnosis. PullLocation strips the file
                ' name from the job file path, so "C:\Jobs\A\garberen.xml" becomes "C:\Jobs\A".
                Logger.LogTrace("Issue happens. Dispatch note creation", New Dictionary(Of String, String) From {
                    {"JobId", frm.JobId.ToString()},
                    {"JobName", frm.JobName},
                    {"JobNumber", frm.JobNumber.ToString()},
                    {"JobType", JobType.Lot.ToString()},
                    {"ExportFBX", frm.ExportFBX.ToString()},
                    {"ExportIFC", frm.ExportIFC.ToString()},
                    {"ExportXray", frm.ExportXray.ToString()},
                    {"CloudModel", frm.CloudModel.ToString()},
                    {"MirrorPlan", frm.Mirror.ToString()},
                    {"CollectDetails", frm.CollectDetails.ToString()},
                    {"PullLocation", frm.GarbeRenFile.Replace("\garberen.xml", "")},
                    {"OutputDWF", frm.OutputDWF.ToString()},
                    {"OutputDWFx", frm.OutputDWFx.ToString()},
                    {"OutputPDF", frm.OutputPDF.ToString()},
                    {"JobLocation", frm.JobLocation},
                    {"DispatchQueue", frm.DispatchQueue},
                {"IsRevitProject", frm.IsRevitProject}
                })
            End Try

            ' notify by email
            If My.MySettings.Default.SendNewJobEmail Then
                ' The email depends only on the SendNewJobEmail setting, not on whether the
                ' dispatch note was created.
                Try
                    Dim msgSubject = $"GarbeRen: New Job Created ( {frm.JobName} )."
                    Dim msgBody As New StringBuilder
                    msgBody.AppendLine("<br />")
                    msgBody.AppendLine($"<b>Name:</b> {frm.JobName}<br />")
                    msgBody.AppendLine($"<b>Number:</b> {frm.JobNumber}<br />")
                    msgBody.AppendLine($"<b>Created By:</b> {Environment.UserName}<br /><br />")
                    msgBody.AppendLine($"<b>Note:</b> This job will be processed automatically if/when GarbeRen Server is running and available.<br /><br />")
                    ' Spaces become %20 so the unquoted href value is not cut at the first space;
                    ' for example "C:\Lot Jobs\A" becomes "C:\Lot%20Jobs\A".
                    msgBody.AppendLine($"<a href={frm.fiJob.DirectoryName.Replace(" ", "%20")}>{frm.fiJob.DirectoryName}</a><br />")

                    ' No files are attached; an empty list is passed.
                    Dim msgAttachments As New List(Of String)

                    ' Sender, server, port, password and SSL choice all come from the email
                    ' settings saved through the settings dialog.
                    Tools.SendMail(My.MySettings.Default.EmailAddress, My.MySettings.Default.DefaultNotifyEmailAddress, msgSubject, msgBody.ToString, msgAttachments, My.MySettings.Default.EmailServerName, My.MySettings.Default.EmailPort, My.MySettings.Default.EmailPassword, My.MySettings.Default.EmailUseSSL)
                Catch ex As Exception
                    ' Email failures are logged and swallowed. The trace lists server details but
                    ' leaves out the password.
                    Logger.LogError("NewLotJobCommand_Execute - sending notification email", ex)
                    Logger.LogTrace("Issue happens. Skip Email", New Dictionary(Of String, String) From {
                        {"FromEmail", My.MySettings.Default.EmailAddress},
                        {"ToEmail", My.MySettings.Default.DefaultNotifyEmailAddress},
                        {"ServerName", My.MySettings.Default.EmailServerName},
                        {"Port", My.MySettings.Default.EmailPort},
                        {"UseSSL", My.MySettings.Default.EmailUseSSL.ToString()}
                    })
                End Try
            End If

        End If
        ' Refresh runs whether the dialog was accepted or cancelled, so a newly written note shows
        ' in the monitor.
        RefreshAll()
    End Sub


    Public ReadOnly Property OpenDispatchQueueFolderCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OpenDispatchQueueFolderCommand_Execute, AddressOf OpenDispatchQueueFolderCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Enabled only while the configured queue folder exists.
    ''' </summary>
    Private Function OpenDispatchQueueFolderCommand_CanExecute(obj As Object) As Boolean
        If IO.Directory.Exists(My.MySettings.Default.DispatchQueueFolder) Then Return True
        Return False
    End Function

    Private Sub OpenDispatchQueueFolderCommand_Execute(obj As Object)
        Logger.LogEvent("Open Folder - Queue")
        Logger.LogDebug($"{NameOf(MainWindow)}.{NameOf(OpenDispatchQueueFolderCommand_Execute)}")
        Try
            ' UseShellExecute must be True so the shell opens the folder in a file browser. With
            ' False, Process.Start would try to run the folder path as a program and fail.
            Dim psi = New ProcessStartInfo(My.MySettings.Default.DispatchQueueFolder) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch ex As Exception
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("opening the queue folder. Please check your connection to the dispatch queue.")
            Logger.LogError(NameOf(OpenDispatchQueueFolderCommand_Execute), ex)
        End Try
    End Sub

    Public ReadOnly Property OpenLotJobsFolderCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OpenLotJobsFolderCommand_Execute, AddressOf OpenLotJobsFolderCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Enabled only while the default job folder exists.
    ''' </summary>
    Private Function OpenLotJobsFolderCommand_CanExecute(obj As Object) As Boolean
        If IO.Directory.Exists(My.MySettings.Default.DefaultJobLocation) Then Return True
        Return False
    End Function

    Private Sub OpenLotJobsFolderCommand_Execute(obj As Object)
        Logger.LogEvent("Open Folder - Jobs")
        Logger.LogDebug($"{NameOf(MainWindow)}.{NameOf(OpenLotJobsFolderCommand_Execute)}")
        Try
            ' Same shell-open approach as the queue folder, applied to the default job location.
            Dim psi = New ProcessStartInfo(My.MySettings.Default.DefaultJobLocation) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch ex As Exception
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("opening the jobs folder. Please check your connection to the dispatch jobs folder.")
            Logger.LogError(NameOf(OpenLotJobsFolderCommand_Execute), ex)
        End Try
    End Sub


    Public ReadOnly Property RefreshJobsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RefreshJobsCommand_Execute, AddressOf RefreshJobsCommand_CanExecute)
        End Get
    End Property

    Private Function RefreshJobsCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub RefreshJobsCommand_Execute(obj As Object)
        Logger.LogEvent("Status - Refresh")
        Logger.LogDebug($"{NameOf(MainWindow)}.{NameOf(RefreshJobsCommand_Execute)}")
        ' A manual refresh reuses the same path as startup and the dialogs, so its errors are
        ' handled in the same way.
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Gets the company (DNS domain) for the local machine.
    ''' </summary>
    ''' <remarks>
    ''' Active Directory errors are caught and logged by TryGetDnsDomainFromAD, for example:
    ''' System.DirectoryServices.ActiveDirectory.ActiveDirectoryOperationException: The specified domain either does not exist or could not be contacted
    ''' </remarks>
    Private Function RetrieveCompany() As String

        ' 1) Try AD.
        Dim adResult As String = TryGetDnsDomainFromAD()
        ' A domain found in AD is lowercased; for example "CORP.LOCAL" becomes "corp.local".
        If Not String.IsNullOrWhiteSpace(adResult) Then
            Return adResult.ToLowerInvariant()
        End If

        ' 2) Fast fallbacks (no AD required).
        Dim envDomain = Environment.GetEnvironmentVariable("USERDNSDOMAIN")
        ' The USERDNSDOMAIN environment variable is the second source and is trimmed and
        ' lowercased like the AD result.
        If Not String.IsNullOrWhiteSpace(envDomain) Then
            Return envDomain.Trim().ToLowerInvariant()
        End If

        Dim netbios As String = Environment.UserDomainName
        ' When the user domain equals the machine name, the logon is a local account, so that
        ' value is rejected. An accepted NetBIOS name is returned without lowercasing, unlike the
        ' two DNS results.
        If Not String.IsNullOrWhiteSpace(netbios) AndAlso Not netbios.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
            Return netbios.Trim()
        End If

        ' 3) Cannot identify company
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the DNS domain of the computer from Active Directory.
    ''' Returns Nothing if the computer is not domain-joined or the lookup fails.
    ''' </summary>
    Private Function TryGetDnsDomainFromAD() As String
        ' Each AD failure is logged at error level and falls through to Nothing, which sends
        ' RetrieveCompany on to its environment fallbacks.
        Try
            ' Attempt lookup
            Dim computerDomain As Domain = System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain()
            ' A Nothing domain also falls through to the final Return Nothing.
            If computerDomain IsNot Nothing Then
                Return computerDomain.Name 'DNS name, like "contoso.com"
            End If
        Catch ex As ActiveDirectoryObjectNotFoundException
            ' Typically: "The computer [MYPC] is not joined to a domain"
            Logger.LogError("AD domain not found (likely not joined): ", ex)
        Catch ex As ActiveDirectoryServerDownException
            Logger.LogError("AD server down: ", ex)
        Catch ex As ActiveDirectoryOperationException
            Logger.LogError("AD operation error: ", ex)
        Catch ex As Exception
            Logger.LogError("Unexpected AD exception: ", ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The constructor runs in this order: designer components, license path, settings migration,
    ''' logging, then the platform and DataContext. Setting DataContext last means bindings first
    ''' see fully initialized properties.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Dim wAssembly As Assembly = Assembly.GetExecutingAssembly()
        Dim wAssemblyFolder As String = IO.Path.GetDirectoryName(wAssembly.Location)
        ' The settings file is expected beside the executing assembly, whatever the current
        ' working directory is.
        QlmSettingsFilePath = IO.Path.Combine(wAssemblyFolder, QlmSettingsFileName)

        lv = New LicenseValidator(QlmSettingsFilePath)

        'Triggers Settings Upgrade
        If My.MySettings.Default.NeedSettingsUpgrade Then
            ' Upgrade migrates stored user settings into the current store. Clearing and saving
            ' the flag keeps it from running again on later starts.
            My.MySettings.Default.Upgrade()
            My.MySettings.Default.NeedSettingsUpgrade = False
            My.MySettings.Default.Save()
        End If

        ' Any failure in logging setup, including a missing appsettings.json, goes only to the
        ' console, and the window still opens.
        Try
            ' Folder for our GarbeRen logging output.
            Dim roamingAppDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim logFolder As String = IO.Path.Combine(roamingAppDataFolder, "GarbeRen", "GarbeRen Dispatch", "Logs")
            ' CreateDirectory also creates any missing parent folders.
            If Not IO.Directory.Exists(logFolder) Then IO.Directory.CreateDirectory(logFolder)

            Dim wVersion As String = wAssembly.GetName().Version.ToString()
            Dim wAppName = wAssembly.GetName().Name.ToString()
            ' Trimmed to three components, as in the About command.
            wVersion = wVersion.Substring(0, wVersion.LastIndexOf("."))

            ' appsettings.json is required, with optional set to False, and is reloaded when it
            ' changes on disk.
            Dim config = New ConfigurationBuilder().SetBasePath(wAssemblyFolder).AddJsonFile("appsettings.json", False, True).Build()
            ' The log path is overridden in memory only. Version 2.1.0 writes to "LSD-2.1.0.log"
            ' in the log folder, giving one log file per version.
            config("Logging:FileLogging:LogFilePath") = IO.Path.Combine(logFolder, $"LSD-{wVersion}.log")

            ' The result may be Nothing when no domain can be identified, and it is passed on as
            ' is.
            Dim company As String = RetrieveCompany()
            LogService.Initialize(config, company, wAppName, wVersion, "", "")

        Catch ex As Exception
            Console.WriteLine("Error initializing logging: " & ex.Message)
        End Try

        ' The dependency property starts from the stored platform so the first binding pass
        ' reflects it.
        GarbeRenPlatform = My.MySettings.Default.GarbeRenPlatform

        ' The window acts as its own data context so XAML can bind to the command properties and
        ' GarbeRenPlatform.
        DataContext = Me

    End Sub

End Class
End Namespace
