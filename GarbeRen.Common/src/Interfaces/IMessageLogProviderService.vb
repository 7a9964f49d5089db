Namespace Interfaces

    ''' <summary>
    ''' Texts and dialogs that Logger uses for its entries.
    ''' </summary>
    Public Interface IMessageLogProviderService
        ''' <summary>
        ''' In MessageLogProviderService each Show* member opens a modal dialog. Logger calls these
        ''' before writing its entry, so the user still sees the dialog when logging is not
        ''' initialized.
        ''' </summary>
        Sub ShowErrorDialogWhenUnhandledExceptionWithCriticalLevel()
        Sub ShowErrorDialogWhenUnhandledExceptionWithErrorLevel(action As String)
        Sub ShowErrorDialogForGeneralError()
        Sub ShowWarningDialog(message As String)
        Sub ShowXmlFileAccessError(filePath As String, action As String, ex As Exception)
        ''' <summary>
        ''' In MessageLogProviderService the Get* members only build entry text and show nothing.
        ''' </summary>
        Function GetWarningMessage(ex As Exception) As String
        Function GetErrorMessage(locationError As String) As String
        Function GetInfoMessage(locationInfo As String) As String
    End Interface

End Namespace
