'IExtensionAPplication interface is for running your own code during startup and shutdown
'http://knowledge.autodesk.com/support/autocad/learn-explore/caas/CloudHelp/cloudhelp/2019/ENU/AutoCAD-DotNet/files/GUID-D93D37AD-B04B-4D7B-9323-97F8256846DE-htm.html

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices.Core

''' <summary>
''' AutoCAD creates this class when the assembly loads and calls Initialize and Terminate on it.
''' </summary>
Public Class MyPlugin
    Implements IExtensionApplication

#Region "QLM"

    Public lv As GarbeRen.Common.QLM.LicenseValidator = Nothing
    Public QlmSettingsFileName As String = "GarbeRen for AutoCAD 1.0.lw.xml"
    Public QlmSettingsFilePath As String = ""

#End Region

    ''' <summary>
    ''' Set in Initialize so that other code can reach the loaded instance. It is Nothing until
    ''' then.
    ''' </summary>
    Friend Shared thisApp As MyPlugin = Nothing

    ''' <summary>
    ''' Runs when plugin is loaded
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize
        thisApp = Me

        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim dllLocation As String = System.IO.Path.GetDirectoryName(assembly.Location)

        'qlm stuff
        QlmSettingsFilePath = IO.Path.Combine(dllLocation, QlmSettingsFileName)
        ' The settings file is expected in the same folder as the plugin DLL.
        lv = New GarbeRen.Common.QLM.LicenseValidator(QlmSettingsFilePath)
        If Not GarbeRen.Common.QLM.LicenseTools.IsValid(lv, QlmSettingsFilePath, Application.MainWindow.Handle, False) Then
            ' Throwing here makes the load fail when the license check does not pass. In that case
            ' the system variable handler below is never attached.
            Throw New Autodesk.AutoCAD.Runtime.Exception
        End If

        AddHandler Application.SystemVariableChanged, AddressOf SysVarChange
    End Sub

    ''' <summary>
    ''' Runs when plugin is unloaded
    ''' </summary>
    Public Sub Terminate() Implements IExtensionApplication.Terminate

    End Sub

    ''' <summary>
    ''' Logs critical exception and messages user to contact GarbeRen support
    ''' </summary>
    ''' <param name="message">Detailed info (internal)</param>
    ''' <param name="ex">Exception object</param>
    Public Sub LogCriticalException(message As String, ex As System.Exception)
        ' The user sees only this fixed text. The message and the exception go only to the log.
        System.Windows.MessageBox.Show("The command could not be completed successfully. Please contact support for assistance.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
        Logging.LogService._logger.LogCritical(message, ex)
    End Sub

    ''' <summary>
    ''' Hides the palette when PROJNAVIPALETTESTATE changes to 0 while the palette is visible. Other
    ''' values leave the palette as it is.
    ''' </summary>
    Private Sub SysVarChange(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.SystemVariableChangedEventArgs)
        If e.Name = "PROJNAVIPALETTESTATE" Then
            If psQuickSheets.ps IsNot Nothing Then
                If psQuickSheets.ps.Visible = True Then
                    If Application.GetSystemVariable("PROJNAVIPALETTESTATE") = 0 Then
                        psQuickSheets.ps.Visible = False
                    End If
                End If
            End If
        End If
    End Sub

End Class
