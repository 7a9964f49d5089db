Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Interfaces
Imports GarbeRen.Logging
Imports System.Windows

''' <summary>
''' Static facade over LogService._logger (003) for the add-ins and the dispatch program. While
''' LogService is not initialized every Log* call is dropped. Port of the Revit add-in's Logger.
''' </summary>
Public Class Logger

    ''' <summary>
    ''' The one provider of dialogs and entry texts shared by every caller.
    ''' </summary>
    Public Shared messageLogProvider As IMessageLogProviderService = New MessageLogProviderService(New MessageBoxService())

    ''' <summary>
    ''' The dialog is shown before the entry is written.
    ''' </summary>
    Public Shared Sub HandleAndLogCriticalException(message As String, ex As Exception)
        ' The dialog comes first, so the user sees it even when LogService._logger is Nothing and
        ' LogCritical below writes nothing. The message is used as the location, so
        ' "ExportCommand" is logged as "Error in ExportCommand.Execute".
        messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithCriticalLevel()
        LogCritical(message, ex)
    End Sub

    ''' <summary>
    ''' When _logger is Nothing, the ?. skips the whole call, including its arguments, so
    ''' GetErrorMessage does not run either.
    ''' </summary>
    Public Shared Sub LogCritical(locationError As String, ex As Exception)
        LogService._logger?.LogCritical(messageLogProvider.GetErrorMessage(locationError), ex)
    End Sub

    ''' <summary>
    ''' ex must not be Nothing whenever a logger exists. The warning text reads ex.Message and
    ''' ex.StackTrace, so the entry carries the full trace.
    ''' </summary>
    Public Shared Sub LogWarning(ex As Exception)
        LogService._logger?.LogWarning(messageLogProvider.GetWarningMessage(ex))
    End Sub

    ''' <summary>
    ''' The text is written exactly as given, with no provider formatting. HandleXmlFileError relies
    ''' on this overload for its own one-line summary.
    ''' </summary>
    Public Shared Sub LogWarning(message As String)
        LogService._logger?.LogWarning(message)
    End Sub

    ''' <summary>
    ''' Builds the same "Error in X.Execute" text as LogCritical, but at error level and without any
    ''' dialog.
    ''' </summary>
    Public Shared Sub LogError(locationError As String, ex As Exception)
        LogService._logger?.LogError(messageLogProvider.GetErrorMessage(locationError), ex)
    End Sub

    ''' <summary>
    ''' The location is wrapped as "Starting X...", so LogInfo("Export") gives "Starting Export...".
    ''' </summary>
    Public Shared Sub LogInfo(locationInfo As String)
        LogService._logger?.LogInformation(messageLogProvider.GetInfoMessage(locationInfo), Nothing)
    End Sub

    ''' <summary>
    ''' The event name goes to the logger unchanged; no provider text is added.
    ''' </summary>
    Public Shared Sub LogEvent(eventName As String)
        LogService._logger?.LogEvent(eventName)
    End Sub

    ''' <summary>
    ''' properties may be Nothing and is passed through as it is; LogTrace below follows the same
    ''' rule.
    ''' </summary>
    Public Shared Sub LogDebug(message As String, Optional properties As Dictionary(Of String, String) = Nothing)
        LogService._logger?.LogDebug(message, properties)
    End Sub

    Public Shared Sub LogTrace(message As String, Optional properties As Dictionary(Of String, String) = Nothing)
        LogService._logger?.LogTrace(message, properties)
    End Sub

    ''' <summary>
    ''' action is a bare verb ("read", "save"); the dialog comes first, then a warning entry.
    ''' </summary>
    Public Shared Sub HandleXmlFileError(filePath As String, action As String, ex As Exception)
        ' The dialog is shown first, then the entry. With action "read" and a
        ' FileNotFoundException, the entry reads "XML file read failed for '<path>':
        ' FileNotFoundException - <message>". ex must not be Nothing, because both steps read its
        ' type.
        messageLogProvider.ShowXmlFileAccessError(filePath, action, ex)
        LogWarning($"XML file {action} failed for '{filePath}': {ex.GetType().Name} - {ex.Message}")
    End Sub

End Class

''' <summary>
''' Turns log locations and exceptions into user-facing text; every dialog has the "GarbeRen"
''' caption and an OK button.
''' </summary>
Public Class MessageLogProviderService
    Implements IMessageLogProviderService

    ''' <summary>
    ''' Every dialog goes through this service. Logger builds it over MessageBoxService, and a
    ''' caller can pass another implementation here.
    ''' </summary>
    Private ReadOnly _msgBoxService As IMessageBoxService
    ''' <summary>
    ''' The same caption is used for every dialog, including the warning dialog.
    ''' </summary>
    Private ReadOnly ErrorCaption As String = "GarbeRen"
    Private ReadOnly FailedCommandMessage As String = "The command could not be completed successfully. Please contact support for assistance."
    Private ReadOnly FailedGeneralMessage As String = "An unexpected error occurred. Please try again or contact support."

    Public Sub New(msgBoxService As IMessageBoxService)
        _msgBoxService = msgBoxService
    End Sub

    ''' <summary>
    ''' Shows only the fixed command-failure text; no exception detail reaches the user.
    ''' </summary>
    Public Sub ShowErrorDialogWhenUnhandledExceptionWithCriticalLevel() Implements IMessageLogProviderService.ShowErrorDialogWhenUnhandledExceptionWithCriticalLevel
        _msgBoxService.Show(FailedCommandMessage, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    ''' <summary>
    ''' "saving the lot" gives "An error occurred while saving the lot. This error has been
    ''' logged..."; an empty action drops the clause.
    ''' </summary>
    Public Sub ShowErrorDialogWhenUnhandledExceptionWithErrorLevel(action As String) Implements IMessageLogProviderService.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel
        Dim actionText = ""
        ' Both Nothing and "" drop the clause. Trim removes stray spaces, so " saving the lot "
        ' still yields "while saving the lot".
        If Not String.IsNullOrEmpty(action) Then actionText = $" while {action.Trim()}"
        Dim message = $"An error occurred{actionText}. This error has been logged. Please contact support to initiate further investigation."
        _msgBoxService.Show(message, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Public Sub ShowErrorDialogForGeneralError() Implements IMessageLogProviderService.ShowErrorDialogForGeneralError
        ' The same caption and OK button as the other dialogs, with the general-failure text and
        ' no action clause.
        _msgBoxService.Show(FailedGeneralMessage, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Public Sub ShowWarningDialog(message As String) Implements IMessageLogProviderService.ShowWarningDialog
        ' The caller's message is shown unchanged, with a warning icon instead of the error icon.
        _msgBoxService.Show(message, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Warning)
    End Sub

    Public Function GetWarningMessage(ex As Exception) As String Implements IMessageLogProviderService.GetWarningMessage
        ' An exception that was never thrown has a StackTrace of Nothing, which interpolates as
        ' empty text after "StackTrace: ".
        Return $"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}"
    End Function

    Public Function GetErrorMessage(locationError As String) As String Implements IMessageLogProviderService.GetErrorMessage
        ' ".Execute" is always appended, so the location should be the command's name alone.
        Return $"Error in {locationError}.Execute"
    End Function

    Public Function GetInfoMessage(locationInfo As String) As String Implements IMessageLogProviderService.GetInfoMessage
        Return $"Starting {locationInfo}..."
    End Function

    Public Sub ShowXmlFileAccessError(filePath As String, action As String, ex As Exception) Implements IMessageLogProviderService.ShowXmlFileAccessError
        Dim errorType As String
        Dim suggestion As String
        ' The match is on the exact short type name, not a type test. A PathTooLongException,
        ' which derives from IOException, therefore falls to Case Else. FileNotFoundException,
        ' although also an IOException, gets its own text because its name is listed first.
        Select Case ex.GetType().Name
            Case "FileNotFoundException"
                errorType = "The file was not found."
                suggestion = "Please verify the file path is correct and the file exists."
            Case "DirectoryNotFoundException"
                errorType = "The directory containing the file was not found."
                suggestion = "Please verify the directory path is correct and exists."
            Case "IOException"
                errorType = "The file may be locked by another process, unavailable on the network, or inaccessible."
                suggestion = "Please close any programs that may have the file open and try again. " &
                             "If the file is on a network drive, verify the connection is stable."
            Case "UnauthorizedAccessException"
                errorType = "Access to the file was denied."
                suggestion = "Please check that you have read/write permissions for this file and try again."
            Case "XmlException"
                errorType = "The file appears to be corrupted or contains invalid XML."
                suggestion = "Please verify the file is a valid GarbeRen XML file. You may need to restore from a backup."
            Case Else
                ' Only this fallback exposes ex.Message to the user; the named cases use fixed
                ' texts.
                errorType = $"An unexpected error occurred: {ex.Message}"
                suggestion = "Please contact support for assistance."
        End Select
        ' action is used as a bare verb: "save" gives "Unable to save the GarbeRen configuration
        ' file:". File, reason and suggestion are separated by blank lines.
        Dim message = $"Unable to {action} the GarbeRen configuration file:{vbCrLf}{vbCrLf}File: {filePath}{vbCrLf}{vbCrLf}Reason: {errorType}{vbCrLf}{vbCrLf}{suggestion}"
        _msgBoxService.Show(message, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

End Class
