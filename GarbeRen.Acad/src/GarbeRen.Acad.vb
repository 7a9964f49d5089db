' Loads the plugin into AutoCAD: Initialize checks the licence, hooks application events, sets up
' file logging from appsettings.json and loads the partial menus, and Terminate unloads those
' menus and releases a floating licence. Initialize must run before the other members are useful,
' because it sets the shared thisApp reference, the licence validator lv, the menu paths and
' isBeta, which the handlers, Terminate and GetCurrentVersion read. While a project is current,
' double-clicking a single preselected polyline that carries conditions opens a modal editor for
' that polyline's data and writes the result back. Terminate is also wired to QuitWillStart.
Imports System.IO
Imports System.ComponentModel
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.AutoCAD.Windows.Data
Imports AcMgd = Autodesk.AutoCAD.ApplicationServices.Application
Imports MApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports AecBase = Autodesk.Aec.PropertyData.DatabaseServices
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common
Imports GarbeRen.Common.QLM
Imports QlmLicenseLib
Imports Microsoft.Extensions.Configuration
Imports System.Reflection
Imports Autodesk.Aec.Project

Public Class MyPlugin : Implements IExtensionApplication

    ''' <summary>
    ''' Shared so that other code and the event handlers can reach the loaded instance; it stays
    ''' Nothing until Initialize runs.
    ''' </summary>
    Friend Shared thisApp As MyPlugin = Nothing
    Friend Shared commandStatus As CommandAvailabilityStatus = Nothing
    Public lv As GarbeRen.Common.QLM.LicenseValidator = Nothing
    Public QlmSettingsFileName As String = "GarbeRen for AutoCAD 1.0.lw.xml"
    Public QlmSettingsFilePath As String = ""
    Public baseDir As String = ""
    Public cuiGarbeRen As String = ""
    Public cuiGarbeRenBeta As String = ""
    Public cuiGarbeRenServer As String = ""
    Public cuiGarbeRenBP2LSA As String = ""

    Const ACAVariable_DoubleClickEdit As String = "DBLCLKEDIT"
    Public QlmValid As Boolean = False
    ''' <summary>
    ''' Read from appsettings.json in Initialize; it picks the beta or release menu there and in
    ''' Terminate, and the version format in GetCurrentVersion.
    ''' </summary>
    Public isBeta As Boolean = False

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        thisApp = Me
        Dim asm As System.Reflection.Assembly
        asm = System.Reflection.Assembly.GetExecutingAssembly
        Dim p As String = Path.GetDirectoryName(asm.Location)
        ' Each backslash is doubled and a trailing pair is added, e.g. C:\Plug becomes C:\\Plug\\;
        ' the menu paths below append .\\CUI\\name, and GetFullPath turns the result into an
        ' absolute path in the CUI folder beside the assembly.
        baseDir = p.Replace("\", "\\") & "\\"
        cuiGarbeRen = Path.GetFullPath(baseDir & ".\\CUI\\GarbeRen.cuix")
        cuiGarbeRenBeta = Path.GetFullPath(baseDir & ".\\CUI\\GarbeRen-Beta.cuix")
        cuiGarbeRenServer = Path.GetFullPath(baseDir & ".\\CUI\\GarbeRenServer.cuix")
        cuiGarbeRenBP2LSA = Path.GetFullPath(baseDir & ".\\CUI\\GarbeRenBP2LSA.cuix")

        ' Built from the plain folder p, so the settings file is read from beside the assembly.
        QlmSettingsFilePath = Path.Combine(p, QlmSettingsFileName)
        lv = New LicenseValidator(QlmSettingsFilePath)
        commandStatus = New CommandAvailabilityStatus()
        ' Throwing here ends Initialize before any handler is attached or any menu is loaded, so
        ' without a valid licence there is no double-click editing and no GarbeRen menus.
        If Not LicenseTools.IsValid(lv, QlmSettingsFilePath, Application.MainWindow.Handle, True) Then
            Throw New Autodesk.AutoCAD.Runtime.Exception
        End If
        AddHandler Application.BeginDoubleClick, AddressOf BeginDoubleClick
        AddHandler Application.SystemVariableChanged, AddressOf SysVarChange
        AddHandler Application.QuitWillStart, Sub() Terminate()

        'Workaround to have AutoCAD 2018 respect the value of DBLCLKEDIT variable
        Dim var As Integer = Convert.ToInt32(Application.GetSystemVariable(ACAVariable_DoubleClickEdit))
        Application.SetSystemVariable(ACAVariable_DoubleClickEdit, 0)
        Application.SetSystemVariable(ACAVariable_DoubleClickEdit, var)

        Try
            Dim licenseData As String = ""
            Dim AssemblyCompany As String
            Dim AssemblyProductName As String
            Dim linfo As ILicenseInfo
            ' The licence info supplies the company and product names that are passed to the log
            ' service below.
            linfo = lv.QlmLicenseObject.GetLicenseInfo(String.Empty, lv.ActivationKey, False, licenseData, "")

            'Gather info for logging
            Dim LocalAppPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim LogDir As String = System.IO.Path.Combine(LocalAppPath, "GarbeRen", "GarbeRen for AutoCAD", "Logs")

            Dim assemblyVersion As String = Assembly.GetExecutingAssembly().GetName().Version.ToString()
            assemblyVersion = assemblyVersion.Substring(0, assemblyVersion.LastIndexOf("."))


            AssemblyCompany = linfo.Company
            AssemblyProductName = linfo.ProductName

            ' CreateDirectory also creates any missing parent folders under the local application
            ' data folder.
            If Not Directory.Exists(LogDir) Then
                Directory.CreateDirectory(LogDir)
            End If

            ' appsettings.json must exist beside the assembly, since optional is False, and it is
            ' reloaded when it changes; the log path set next only overrides the in-memory value,
            ' not the file.
            Dim builder As IConfigurationBuilder = New ConfigurationBuilder().SetBasePath(p).AddJsonFile("appsettings.json", False, True)
            Dim configuration As IConfigurationRoot = builder.Build()
            configuration("Logging:FileLogging:LogFilePath") = Path.Combine(LogDir, $"LSA-{assemblyVersion}.log")
            Logging.LogService.Initialize(configuration, AssemblyCompany, AssemblyProductName, assemblyVersion, "AutoCAD Architecture", MApp.Version.ToString())

            ' The IsBeta entry must be present and read True or False, because Boolean.Parse
            ' throws on anything else.
            isBeta = Boolean.Parse(configuration.GetSection("applicationSettings:IsBeta").Value)

            If isBeta Then
                Application.LoadPartialMenu(cuiGarbeRenBeta)
            Else
                Application.LoadPartialMenu(cuiGarbeRen)
            End If

            ' The server and BP2LSA menus are added on top of the base menu, each only when the
            ' licence allows it.
            If LicenseTools.IsServer(thisApp.lv) Then
                Application.LoadPartialMenu(cuiGarbeRenServer)
            Else

            End If
            If LicenseTools.IsBP2LSA(thisApp.lv) Then
                Application.LoadPartialMenu(cuiGarbeRenBP2LSA)
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try

    End Sub

    ''' <summary>
    ''' Runs on every double-click but acts only when a project is current and exactly one
    ''' already-selected object is a polyline; the garberen.xml file in the project file's folder is
    ''' handed to the editor.
    ''' </summary>
    Private Sub BeginDoubleClick(sender As Object, e As BeginDoubleClickEventArgs)
        If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            Dim projFile As New System.IO.FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            Dim db As Database = HostApplicationServices.WorkingDatabase
            Dim ed As Editor = doc.Editor

            Dim pSr As PromptSelectionResult = ed.SelectImplied

            If pSr.Status = PromptStatus.OK Then
                If pSr.Value.Count = 1 Then
                    Dim idIpolyOpt As SelectedObject = pSr.Value(0)
                    Dim oDbObj As DBObject = Nothing
                    Using oTx As Transaction = db.TransactionManager.StartTransaction
                        ' The object is opened for read only to test its type and to get the
                        ' polyline that is passed to DwgTools.
                        oDbObj = idIpolyOpt.ObjectId.GetObject(OpenMode.ForRead)
                    End Using
                    If TypeOf oDbObj Is Polyline Then
                        Dim oPoly As Polyline = oDbObj

                        Dim opt As PolyOpt = DwgTools.GetPolyOpt(oPoly)
                        ' A polyline with no conditions is left alone, so the double-click
                        ' continues without the editor and the selection is kept.
                        If opt.Conditions.Count < 1 Then
                            Exit Sub
                        End If

                        Using oDocLock As DocumentLock = doc.LockDocument

                            ' The current DBLCLKEDIT value is saved, and double-click editing is
                            ' turned off while the modal editor is open; the value is restored
                            ' after the editor closes.
                            Dim var As Integer = Convert.ToInt32(Application.GetSystemVariable(ACAVariable_DoubleClickEdit))
                            Application.SetSystemVariable(ACAVariable_DoubleClickEdit, 0)

                            Dim oEditLotLine As New GarbeRen.Acad.Common.Views.EditPolyOpt
                            oEditLotLine.lspecFile = projFile.DirectoryName & "\garberen.xml"
                            oEditLotLine.PolyOpt = opt
                            ' The label is refreshed before the editor is shown, so it opens with
                            ' text that matches the current conditions.
                            DwgTools.RefreshPolyOptLabel(oEditLotLine.PolyOpt)
                            If Application.ShowModalWindow(oEditLotLine) Then
                                'Save

                                If oEditLotLine.PolyOpt.Stretch Then
                                    For Each dCond In oEditLotLine.PolyOpt.Conditions
                                        If String.IsNullOrEmpty(dCond.OriginHandle) OrElse String.IsNullOrEmpty(dCond.DestinationHandle) Then
                                            oEditLotLine.PolyOpt.Stretch = False
                                            Exit For
                                        End If
                                    Next
                                End If

                                DwgTools.SavePolyOpt(oPoly, oEditLotLine.PolyOpt)

                                DwgTools.RefreshPolyOptLabel(oEditLotLine.PolyOpt)
                            Else
                                ' On cancel the edited copy is discarded: the data is read back
                                ' from the polyline, and its label is refreshed from that.
                                DwgTools.RefreshPolyOptLabel(DwgTools.GetPolyOpt(oPoly))
                            End If

                            Application.SetSystemVariable(ACAVariable_DoubleClickEdit, var)
                        End Using
                        ' A zero-length array clears the pickfirst selection, so the polyline is
                        ' no longer selected after editing.
                        Dim empty(-1) As ObjectId
                        ed.SetImpliedSelection(empty)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub SysVarChange(sender As Object, e As SystemVariableChangedEventArgs)
        ' The GarbeRen palette is hidden when the Project Navigator palette state becomes 0.
        If e.Name = "PROJNAVIPALETTESTATE" Then
            If psGarbeRen.ps IsNot Nothing Then
                If psGarbeRen.ps.Visible Then
                    If Application.GetSystemVariable("PROJNAVIPALETTESTATE") = 0 Then
                        psGarbeRen.ps.Visible = False
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Each menu unload and the licence release sit in their own Try, so a failure is logged and
    ''' the remaining steps still run.
    ''' </summary>
    Public Sub Terminate() Implements IExtensionApplication.Terminate
        Try
            If isBeta Then
                Application.UnloadPartialMenu(thisApp.cuiGarbeRenBeta)
            Else
                Application.UnloadPartialMenu(thisApp.cuiGarbeRen)
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        Try
            Application.UnloadPartialMenu(thisApp.cuiGarbeRenServer)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        Try
            Application.UnloadPartialMenu(thisApp.cuiGarbeRenBP2LSA)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        Try
            ' Only a floating licence is deactivated on exit, so that it is released; other
            ' licence types are left active.
            If LicenseTools.IsFloating(lv) Then
                LicenseTools.Deactivate(lv)
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Shows a generic message to the user first; the message and exception are logged only after
    ''' the box is dismissed, because MessageBox.Show blocks until then.
    ''' </summary>
    Public Sub LogCriticalException(message As String, ex As System.Exception)
        System.Windows.MessageBox.Show("The command could not be completed successfully. Please contact support for assistance.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
        Logging.LogService._logger.LogCritical(message, ex)
    End Sub

    ''' <summary>
    ''' Beta builds report the full file version string, e.g. 1.2.3.4. Release builds report the
    ''' assembly version without its last part, e.g. 1.2.3, which is the same form used in the log
    ''' file name.
    ''' </summary>
    Public Function GetCurrentVersion() As String
        Dim version As String = ""
        If thisApp.isBeta Then
            Dim exe As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim fileVer As FileVersionInfo = FileVersionInfo.GetVersionInfo(exe.Location)
            version = fileVer.FileVersion
        Else

            version = Assembly.GetExecutingAssembly().GetName().Version.ToString()
            version = version.Substring(0, version.LastIndexOf("."))

        End If
        Return version
    End Function

End Class
