' Holds user-facing hint texts and one routine that reports a caught exception. The routine shows
' the exception message, followed by a caller-supplied hint, in a warning message box. It then
' logs the message and stack trace as a warning.
Imports System.Windows
Imports GarbeRen.Logging

Namespace HandleException
    Public Module ErrorHandler
        ' Constants that identify common errors or actions
        Public Const NoActiveCommands As String = "Please ensure no commands are active and try again."
        Public Const TryAgain As String = "Please try again or contact support if the issue persists."
        Public Const FileInUse As String = "Please ensure no other session is opening this file."
        Public Const CorruptedFile As String = "This file may be corrupted or unreadable. Please refer to Autodesk's recommended solution steps:" & vbCrLf &
                                               "https://www.autodesk.com/support/technical/article/caas/sfdcarticles/sfdcarticles/Error-decrypting-data-message-when-opening-project-drawing.html"

        Public Sub NotifyAndLogException(ex As Exception, userMessage As String, title As String)
            ' For example, a message "Access denied" with TryAgain produces two lines: the message
            ' first, then the hint.
            Dim errorMessage As String = String.Format("{0}{1}{2}", ex.Message, vbCrLf, userMessage)
            ' The box is modal, so the log entry is written only after the user closes it.
            MessageBox.Show(errorMessage, title, MessageBoxButton.OK, MessageBoxImage.Exclamation)

            _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Sub
    End Module
End Namespace
