' Acts as the AutoCAD extension entry point. When loaded, it stores itself in a shared field and
' builds paths to the license settings and help files beside the assembly. It then creates the
' license validator that commands check, and throws if validation fails. It also gives commands
' one handler that shows a generic message and logs the critical error.
Imports System.Reflection
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Common.QLM
Imports GarbeRen.Logging
Imports System.Windows

Public Class MyPlugin
    Implements IExtensionApplication

    Public Shared thisApp As MyPlugin = Nothing

    Public lv As LicenseValidator = Nothing
    Public QlmSettingsFileName As String = "GarbeRen for AutoCAD 1.0.lw.xml"
    Public QlmSettingsFilePath As String = ""
    Public Bp2LsaHelpName As String = "BP2LSA Help.xps"
    Public Bp2LsaHelpPath As String

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        ' This is set first, so commands can reach this instance and its validator.
        thisApp = Me

        Dim a = Assembly.GetExecutingAssembly()
        Dim executingLocation As String = Path.GetDirectoryName(a.Location)

        QlmSettingsFilePath = Path.Combine(executingLocation, QlmSettingsFileName)
        Bp2LsaHelpPath = Path.Combine(executingLocation, Bp2LsaHelpName)

        lv = New LicenseValidator(QlmSettingsFilePath)

        ' Validation is given AutoCAD's main window handle to use as the owner of any dialogs.
        If (LicenseTools.IsValid(lv, QlmSettingsFilePath, Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle, False) = False) Then
            Throw New Autodesk.AutoCAD.Runtime.Exception()
        End If
   End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate

    End Sub



    Public Sub LogCriticalException(message As String, ex As System.Exception)
        ' The modal message box blocks until it is dismissed, and only then is the error logged.
        MessageBox.Show("The command could not be completed successfully. Please contact support for assistance.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        LogService._logger.LogCritical(message, ex)
    End Sub
End Class
