using System;
using System.Windows;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Turns log locations and exceptions into user-facing text; every dialog uses the same
    /// "GarbeRen" caption and an OK button.
    /// </summary>
    public class MessageLogProviderService : IMessageLogProviderService
    {
        private readonly GarbeRen.Revit.Helpers.IMessageBoxService _msgBoxService;
        private string ErrorCaption, FailedCommandMessage, FailedGeneralMessage;
        public MessageLogProviderService(GarbeRen.Revit.Helpers.IMessageBoxService msgBoxService)
        {
            ErrorCaption = "GarbeRen";
            FailedCommandMessage = "The command could not be completed successfully. Please contact support for assistance.";
            FailedGeneralMessage = "An unexpected error occurred. Please try again or contact support.";
            _msgBoxService = msgBoxService;
        }

        public void ShowErrorDialogWhenUnhandledExceptionWithCriticalLevel()
        {
            _msgBoxService.Show(FailedCommandMessage, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
        }

        /// <summary>
        /// Shows an error dialog for errors that are recoverable and logged, but may indicate issues
        /// that should be investigated by support. Use this for caught exceptions that aren't critical.
        /// </summary>
        /// <param name="action">Optional description of what was being attempted (e.g., "loading worksets", "ranking elements")</param>
        public void ShowErrorDialogWhenUnhandledExceptionWithErrorLevel(string action)
        {
            // A null or empty action leaves the sentence as "An error occurred." with no "while"
            // clause; whitespace-only input yields " while ".
            string actionText = "";
            if (!string.IsNullOrEmpty(action))
            {
                actionText = $" while {action.Trim()}";
            }
            string message = $"An error occurred{actionText}. This error has been logged. Please contact support to initiate further investigation.";

            _msgBoxService.Show(message, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
        }

        /// <summary>
        /// Shows a standard error dialog for general error situations where operations may have been interrupted.
        /// </summary>
        public void ShowErrorDialogForGeneralError()
        {
            _msgBoxService.Show(FailedGeneralMessage, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
        }

        /// <summary>
        /// Shows a warning dialog to the user
        /// </summary>
        /// <param name="message">Warning message to display</param>
        public void ShowWarningDialog(string message)
        {
            _msgBoxService.Show(message, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Warning);
        }

        public string GetWarningMessage(Exception ex)
        {
            return $"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}";
        }

        public string GetErrorMessage(string locationError)
        {
            // "Execute" is always appended, so callers pass a bare command or class name, e.g.
            // "MyCommand" gives "Error in MyCommand.Execute".
            return $"Error in {locationError}.Execute";
        }

        public string GetInfoMessage(string locationInfo)
        {
            return $"Starting {locationInfo}...";
        }

        /// <summary>
        /// Shows a specific dialog for XML file access errors with troubleshooting guidance
        /// </summary>
        /// <param name="filePath">Path to the XML file</param>
        /// <param name="action">What was being attempted</param>
        /// <param name="ex">The exception that occurred</param>
        public void ShowXmlFileAccessError(string filePath, string action, System.Exception ex)
        {
            string errorDetails = "";
            string troubleshootingSteps = "";

            // Determine specific error type and provide targeted guidance
            switch (ex.GetType().Name)
            {
                case nameof(System.IO.FileNotFoundException):
                    errorDetails = "The file was not found.";
                    troubleshootingSteps = "Please verify the file path is correct and the file exists.";
                    break;
                case nameof(System.IO.DirectoryNotFoundException):
                    errorDetails = "The directory containing the file was not found.";
                    troubleshootingSteps = "Please verify the directory path is correct and exists.";
                    break;
                case nameof(System.IO.IOException):
                    errorDetails = "The file may be locked by another process, unavailable on the network, or inaccessible.";
                    troubleshootingSteps = "Please close any programs that may have the file open and try again. If the file is on a network drive, verify the connection is stable.";
                    break;
                case nameof(System.UnauthorizedAccessException):
                    errorDetails = "Access to the file was denied.";
                    troubleshootingSteps = "Please check that you have read/write permissions for this file and try again.";
                    break;
                case nameof(System.Xml.XmlException):
                    errorDetails = "The file appears to be corrupted or contains invalid XML.";
                    troubleshootingSteps = "Please verify the file is a valid GarbeRen XML file. You may need to restore from a backup.";
                    break;
                default:
                    // Only the default branch shows the raw exception message; known types get
                    // fixed wording.
                    errorDetails = $"An unexpected error occurred: {ex.Message}";
                    troubleshootingSteps = "Please contact support for assistance.";
                    break;
            }

            // The action is inserted as a verb, so callers pass words like "load" or "save" to
            // read "Unable to load the ...".
            string message = $"Unable to {action} the GarbeRen configuration file:" + "\r\n\r\n"
                           + $"File: {filePath}" + "\r\n\r\n"
                           + $"Reason: {errorDetails}" + "\r\n\r\n"
                           + troubleshootingSteps;

            _msgBoxService.Show(message, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }
}
