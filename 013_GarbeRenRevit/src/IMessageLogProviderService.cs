namespace GarbeRen.Revit
{
    /// <summary>
    /// Dialogs and message texts behind Logger's static methods (Logger.messageLogProvider).
    /// </summary>
    public interface IMessageLogProviderService
    {
        void ShowErrorDialogWhenUnhandledExceptionWithCriticalLevel();
        void ShowErrorDialogWhenUnhandledExceptionWithErrorLevel(string action);
        void ShowErrorDialogForGeneralError();
        void ShowWarningDialog(string message);
        string GetWarningMessage(Exception ex);
        string GetErrorMessage(string locationError);
        string GetInfoMessage(string locationInfo);
        void ShowXmlFileAccessError(string filePath, string action, Exception ex);
    }
}
