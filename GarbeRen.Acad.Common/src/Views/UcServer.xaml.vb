' Backs a WPF panel that configures and starts a server mode inside AutoCAD. Each shown value
' (project file, dispatch queue folder, email summary, source-drawing cleanup choice, global
' priority) lives in a dependency property that RefreshAll fills from GetAcadSetting, and that the
' click and drop-down handlers write back through SaveAcadSetting. Start attaches
' ServerTools.OnIdle to the application Idle event and sets IsOn. Stop detaches it, clears IsOn
' and moves pending dispatch notes from the session folder into a Failed folder. The constructor
' fills the option lists before RefreshAll and sets DataContext to itself last, so the XAML binds
' straight to these properties.
Imports GarbeRen.Common.Views
Imports System.Collections.ObjectModel
Imports GarbeRen.Common
Imports GarbeRen.Common.Config
Imports GarbeRen.Logging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.IO

Namespace Views
Public Partial Class ucServer
    Public lspecFile As String

#Region "Dependency Properites"

    ''' <summary>
    ''' Registered without metadata, so until RefreshAll runs, the strings read as Nothing and the
    ''' Booleans as False; the XAML binds to these by name.
    ''' </summary>
    Public Shared ReadOnly DefaultProjectProperty As DependencyProperty = DependencyProperty.Register("DefaultProject", GetType(String), GetType(ucServer))
    Public Shared ReadOnly DispatchQueueProperty As DependencyProperty = DependencyProperty.Register("DispatchQueue", GetType(String), GetType(ucServer))
    Public Shared ReadOnly EmailSettingsProperty As DependencyProperty = DependencyProperty.Register("EmailSettings", GetType(String), GetType(ucServer))
    Public Shared ReadOnly IsOnProperty As DependencyProperty = DependencyProperty.Register("IsOn", GetType(Boolean), GetType(ucServer))

    Public Shared ReadOnly IsProcessingProperty As DependencyProperty = DependencyProperty.Register("IsProcessing", GetType(Boolean), GetType(ucServer))

    ''' <summary>
    ''' Holds every SourceDrawingCleanup value, filled once in the constructor, as the drop-down's
    ''' items; SelSourceDrawingCleanup holds the chosen one.
    ''' </summary>
    Public Shared ReadOnly SourceDrawingCleanupProperty As DependencyProperty = DependencyProperty.Register("SourceDrawingCleanup", GetType(ObservableCollection(Of Enums.SourceDrawingCleanup)), GetType(ucServer))

    Public Shared ReadOnly SelSourceDrawingCleanupProperty As DependencyProperty = DependencyProperty.Register("SelSourceDrawingCleanup", GetType(Enums.SourceDrawingCleanup), GetType(ucServer))


#End Region

#Region "Properties"

    Public Property DefaultProject As String
        Get
            ' GetValue returns Object; the implicit narrowing to String here and in the other
            ' getters needs Option Strict Off.
            Return Me.GetValue(DefaultProjectProperty)
        End Get
        Set
            Me.SetValue(DefaultProjectProperty, Value)
        End Set
    End Property

    Public Property DispatchQueue As String
        Get
            Return Me.GetValue(DispatchQueueProperty)
        End Get
        Set
            Me.SetValue(DispatchQueueProperty, Value)
        End Set
    End Property

    Public Property EmailSettings As String
        Get
            Return Me.GetValue(EmailSettingsProperty)
        End Get
        Set
            Me.SetValue(EmailSettingsProperty, Value)
        End Set
    End Property

    Public Property IsOn As Boolean
        Get
            Return Me.GetValue(IsOnProperty)
        End Get
        Set
            Me.SetValue(IsOnProperty, Value)
        End Set
    End Property

    Public Property IsProcessing As Boolean
        Get
            Return Me.GetValue(IsProcessingProperty)
        End Get
        Set
            Me.SetValue(IsProcessingProperty, Value)
        End Set
    End Property

    Public Property SourceDrawingCleanup As ObservableCollection(Of Enums.SourceDrawingCleanup)
        Get
            Return GetValue(SourceDrawingCleanupProperty)
        End Get
        Set
            SetValue(SourceDrawingCleanupProperty, value)
        End Set
    End Property

    Public Property SelSourceDrawingCleanup As Enums.SourceDrawingCleanup
        Get
            Return GetValue(SelSourceDrawingCleanupProperty)
        End Get
        Set
            SetValue(SelSourceDrawingCleanupProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' GlobalPriority maps each priority value to its display text for the priority drop-down, and
    ''' SelGlobalPriority holds the chosen key.
    ''' </summary>
    Public Shared GlobalPriorityProperty As DependencyProperty = DependencyProperty.Register("GlobalPriority", GetType(Dictionary(Of GlobalPriority, String)), GetType(ucServer))
    Public Shared SelGlobalPriorityProperty As DependencyProperty = DependencyProperty.Register("SelGlobalPriority", GetType(GlobalPriority), GetType(ucServer))
    Public Property GlobalPriority As Dictionary(Of GlobalPriority, String)
        Get
            Return GetValue(GlobalPriorityProperty)
        End Get
        Set(value As Dictionary(Of GlobalPriority, String))
            SetValue(GlobalPriorityProperty, value)
        End Set
    End Property


    Public Property SelGlobalPriority As GlobalPriority
        Get
            Return GetValue(SelGlobalPriorityProperty)
        End Get
        Set
            SetValue(SelGlobalPriorityProperty, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Reloads every shown value from the stored settings, overwriting whatever the properties
    ''' held.
    ''' </summary>
    Public Sub RefreshAll()
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(RefreshAll)} START")
        DefaultProject = GetAcadSetting(ServerSectionName, DefaultProjectSettingName)
        DispatchQueue = GetAcadSetting(ServerSectionName, DispatchQueueFolderSettingName)
        ' Builds a read-only summary such as "server, port, address, True" from four settings; the
        ' password setting is left out.
        EmailSettings = GetAcadSetting(ServerSectionName, EmailServerNameSettingName) + ", " + GetAcadSetting(ServerSectionName, EmailPortSettingName) + ", " + GetAcadSetting(ServerSectionName, EmailAddressSettingName) + ", " + GetAcadSetting(ServerSectionName, EmailUseSSLSettingName)
        ' Both stored numbers are parsed with CInt. If either fails, for example on an empty or
        ' non-numeric setting, both fall back together, so a valid cleanup value read first is
        ' still reset to 0 when the priority is bad.
        Try
            SelSourceDrawingCleanup = CInt(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.SourceDrawingCleanupSettingName))
            SelGlobalPriority = CInt(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.GlobalPrioritySettingName))
        Catch ex As Exception
            ' Fallbacks go only into the properties and are not saved, so the stored text stays as
            ' it was until a drop-down is closed.
            SelSourceDrawingCleanup = 0
            SelGlobalPriority = 5
            _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(RefreshAll)} END")
    End Sub

    Private Sub DefaultProject_Click(sender As Object, e As RoutedEventArgs)
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(DefaultProject_Click)} START")
        ' Only a chosen .apj file is kept; cancelling leaves both the property and the stored
        ' setting unchanged.
        Dim odl As New Forms.OpenFileDialog With {.Filter = "Project Files (*.apj)|*.apj"}
        If odl.ShowDialog = Forms.DialogResult.OK Then
            DefaultProject = odl.FileName
            SaveAcadSetting(ServerSectionName, DefaultProjectSettingName, DefaultProject)
        End If
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(DefaultProject_Click)} END")
    End Sub

    Private Sub DispatchQueue_Click(sender As Object, e As RoutedEventArgs)
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(DispatchQueue_Click)} START")
        ' Same pattern as the project picker: the folder path is shown and saved only when the
        ' dialog returns OK.
        Dim fbd As New Forms.FolderBrowserDialog
        If fbd.ShowDialog = Forms.DialogResult.OK Then
            DispatchQueue = fbd.SelectedPath
            SaveAcadSetting(ServerSectionName, DispatchQueueFolderSettingName, DispatchQueue)
        End If
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(DispatchQueue_Click)} END")
    End Sub


    Private Sub EmailSettings_Click(sender As Object, e As RoutedEventArgs)
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(EmailSettings_Click)} START")
        ' UseSSL is stored as Boolean text written by ToString below; an empty or unparsable value
        ' makes CBool throw, which is logged and leaves useSSL False.
        Dim useSSL As Boolean = False
        Try
            useSSL = CBool(GarbeRenDefaults.GetAcadSetting(ServerSectionName, EmailUseSSLSettingName))
        Catch ex As Exception
            _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        ' The dialog is prefilled with the stored values, password included, so accepting without
        ' edits writes the same values back.
        Dim es As New EmailSettings(GetAcadSetting(ServerSectionName, EmailServerNameSettingName), GetAcadSetting(ServerSectionName, EmailPortSettingName), GetAcadSetting(ServerSectionName, EmailAddressSettingName), GetAcadSetting(ServerSectionName, EmailPasswordSettingName), useSSL)
        ' The five settings are saved only on acceptance; RefreshAll runs either way, so the
        ' summary shows whatever is stored.
        If es.ShowDialog Then
            SaveAcadSetting(ServerSectionName, EmailServerNameSettingName, es.ServerName)
            SaveAcadSetting(ServerSectionName, EmailPortSettingName, es.Port)
            SaveAcadSetting(ServerSectionName, EmailAddressSettingName, es.EmailAddress)
            SaveAcadSetting(ServerSectionName, EmailPasswordSettingName, es.EmailPassword)
            SaveAcadSetting(ServerSectionName, EmailUseSSLSettingName, es.UseSSL.ToString)
        End If
        RefreshAll()
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(EmailSettings_Click)} END")
    End Sub

    Public Sub Start_Click(sender As Object, e As RoutedEventArgs)
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(Start_Click)} START")
        Try
            ' An empty or invalid queue folder setting makes DirectoryInfo throw here, before the
            ' Idle handler is attached, so the server stays off and the error is only logged.
            Dim parentDir As New DirectoryInfo(GetAcadSetting(ServerSectionName, DispatchQueueFolderSettingName))
            ' A failure inside GetServerSessionDispatchDir also happens before subscribing and
            ' likewise keeps the server from starting.
            Dim sessionDispatchDir As DirectoryInfo = GetServerSessionDispatchDir(parentDir, True)
            ' ServerTools.OnIdle now runs each time AutoCAD raises Idle, until Stop_Click removes
            ' the same delegate.
            AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf ServerTools.OnIdle
            IsOn = True
        Catch ex As Exception
            _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(Start_Click)} END")
    End Sub

    Public Sub Stop_Click(sender As Object, e As RoutedEventArgs)
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(Stop_Click)} START")
        Try
            ' Unsubscribing and clearing IsOn come first, so the server stops even if the folder
            ' cleanup below throws.
            RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf ServerTools.OnIdle
            IsOn = False

            Dim parentDir As New DirectoryInfo(GetAcadSetting(ServerSectionName, DispatchQueueFolderSettingName))
            Dim sessionDispatchDir As DirectoryInfo = GetServerSessionDispatchDir(parentDir, False)

            ' Move file to failed folder
            Dim failedDir As New DirectoryInfo(parentDir.FullName + "\Failed")
            ' The Failed subfolder of the queue folder receives the unsent dispatch notes and is
            ' created only when it is missing.
            If Not failedDir.Exists Then
                failedDir.Create()
            End If

            If sessionDispatchDir.Exists Then ' is possible that this directory was removed as the server was running, or this may be the first time stop was clicked, etc.
                ' Only files whose names start with DispatchNotePrefix are moved; any other files
                ' go when the folder is deleted below.
                For Each fi As FileInfo In sessionDispatchDir.GetFiles($"{DispatchNotePrefix}*")
                    Dim newFileName As String = $"{failedDir.FullName}\{fi.Name}"
                    ' File.Move throws when the target exists, so an older note of the same name
                    ' in Failed is deleted first and the newer one replaces it.
                    If System.IO.File.Exists(newFileName) Then
                        System.IO.File.Delete(newFileName)
                    End If
                    System.IO.File.Move(fi.FullName, newFileName)
                Next
                ' Recursive delete removes the session folder and anything left in it; if a move
                ' throws, the loop stops, the folder stays, and the error is logged.
                sessionDispatchDir.Delete(True)
            End If
        Catch ex As Exception
            _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(Stop_Click)} END")
    End Sub

    Private Sub CbSourceCleanup_DropDownClosed(sender As Object, e As EventArgs)
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(CbSourceCleanup_DropDownClosed)} START")
        ' Runs whenever the list closes, even without a change; an empty selection converts to 0
        ' through CInt(Nothing).
        SelSourceDrawingCleanup = CInt(cbSourceCleanup.SelectedItem)
        ' Saved as the integer value, which is the form RefreshAll parses back with CInt.
        GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.SourceDrawingCleanupSettingName, CInt(SelSourceDrawingCleanup))
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(CbSourceCleanup_DropDownClosed)} END")
    End Sub


    Private Sub CbGlobalPriority_DropDownClosed(sender As Object, e As EventArgs)
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(CbGlobalPriority_DropDownClosed)} START")
        ' SelectedValue is converted to Integer and then to the enum, and stored as that integer,
        ' matching what RefreshAll reads.
        SelGlobalPriority = CInt(CbGlobalPriority.SelectedValue)
        GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.GlobalPrioritySettingName, CInt(SelGlobalPriority))
        _logger.LogInformation($"{NameOf(ucServer)}.{NameOf(CbGlobalPriority_DropDownClosed)} END")
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Reading this shared field loads the WpfAnimatedGif assembly and initialises
        ' ImageBehavior at construction; the returned type is discarded.
        WpfAnimatedGif.ImageBehavior.AutoStartProperty.GetType()
        Dim theVersion As Version = Autodesk.AutoCAD.ApplicationServices.Core.Application.Version

        ' AndAlso binds tighter than OrElse: version 23.1 or any 24.x and later get the dark
        ' background, while 23.0 and earlier keep the default.
        If theVersion.Major >= 24 OrElse (theVersion.Major >= 23) AndAlso theVersion.Minor >= 1 Then
            Dim bc As New BrushConverter
            Me.Background = bc.ConvertFrom("#3B4453") ' #2C313C better
        End If

        SourceDrawingCleanup = New ObservableCollection(Of Enums.SourceDrawingCleanup)
        ' Each enum value is read as Integer and converted back on Add, so the list holds the
        ' values in the order GetValues returns them.
        For Each i As Integer In [Enum].GetValues(GetType(Enums.SourceDrawingCleanup))
            SourceDrawingCleanup.Add(i)
        Next
        GlobalPriority = New Dictionary(Of GlobalPriority, String)
        GlobalPriority = DispatchTools.DictGlobalPriority
        ' RefreshAll runs after both option lists exist, and DataContext is set last so the
        ' bindings resolve against this control's own properties.
        RefreshAll()
        DataContext = Me
    End Sub
End Class
End Namespace
