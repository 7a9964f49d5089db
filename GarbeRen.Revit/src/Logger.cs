/*
 * Gives the add-in one static entry point for logging and for error dialogs shown to the user.
 * Each Log method forwards to LogService._logger through a null-conditional call, so while that
 * logger is unset nothing is written and no exception is raised. Several of these methods first
 * build their text through messageLogProvider. MessageLogProviderService supplies those fixed
 * message formats and shows dialogs through an IMessageBoxService. The Handle methods combine
 * both: they show a dialog first and then write the log entry.
 */
using GarbeRen.Logging;
using GarbeRen.Revit.Helpers;
using System;
using System.Collections.Generic;
using GarbeRen.Common.Interfaces;

namespace GarbeRen.Revit
{
    public class Logger
    {
        /// <summary>
        /// Public, static and not readonly, so assigning another IMessageLogProviderService changes
        /// the dialogs and message text for every Logger method from then on.
        /// </summary>
        public static IMessageLogProviderService messageLogProvider = new MessageLogProviderService(new MessageBoxService());

        public Logger() 
        {

        }

        /// <summary>
        /// Shows the generic failed-command dialog, which carries no detail from message or ex, and
        /// then logs both at critical level.
        /// </summary>
        public static void HandleAndLogCriticalException(string message, Exception ex)
        {
            messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithCriticalLevel();
            LogCritical(message, ex);

        }
        public static void LogCritical(string locationError, Exception ex)
        {
            // The location is wrapped by GetErrorMessage, so LogCritical("Sync", ex) writes "Error
            // in Sync.Execute" with the exception attached.
            LogService._logger?.LogCritical(messageLogProvider.GetErrorMessage(locationError), ex);
        }

        /// <summary>
        /// Logs only text built from ex (message plus stack trace) with no exception object
        /// attached, unlike the string overload below, which logs its text unchanged.
        /// </summary>
        public static void LogWarning(Exception ex)
        {
            LogService._logger?.LogWarning(messageLogProvider.GetWarningMessage(ex));
        }

        public static void LogWarning(string message)
        {
            LogService._logger?.LogWarning(message);
        }

        public static void LogError(string locationError, Exception ex)
        {
            LogService._logger?.LogError(messageLogProvider.GetErrorMessage(locationError), ex);
        }

        /// <summary>
        /// Determines whether the exception was raised because the Revit API was called
        /// outside of a valid API context.
        /// </summary>
        public static bool IsRevitApiContextException(Exception ex)
        {
            // A null exception counts as not being an API-context error instead of throwing.
            if (ex == null)
            {
                return false;
            }
            var msg = ex.Message;
            // Substring match that ignores case, so either phrase is found anywhere inside a
            // longer message.
            return msg.IndexOf("outside of API context", StringComparison.OrdinalIgnoreCase) >= 0
                   || msg.IndexOf("outside of a standard API execution", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        public static void LogInfo(string locationInfo)
        {
            LogService._logger?.LogInformation(messageLogProvider.GetInfoMessage(locationInfo), null);
        }

        public static void LogEvent(string eventName)
        {
            LogService._logger?.LogEvent(eventName);
        }

        public static void LogDebug(string message, Dictionary<string, string>? properties = null)
        {
            LogService._logger?.LogDebug(message, properties);
        }

        public static void LogTrace(string message, Dictionary<string, string>? properties = null)
        {
            LogService._logger?.LogTrace(message, properties);
        }

        /// <summary>
        /// The dialog wording depends on the exception type, and the log line reads like "XML file
        /// load failed for 'settings.xml': IOException - &lt;message&gt;"; the action word appears
        /// in both texts.
        /// </summary>
        public static void HandleXmlFileError(string filePath, string action, Exception ex)
        {
            messageLogProvider.ShowXmlFileAccessError(filePath, action, ex);
            LogWarning($"XML file {action} failed for '{filePath}': {ex.GetType().Name} - {ex.Message}");
        }

    }

    /// <summary>
    /// Builds log message strings and shows Error or Warning message boxes through the injected
    /// service; every dialog it shows has a single OK button and the ErrorCaption title.
    /// </summary>
    public class MessageLogProviderService : IMessageLogProviderService
    {
        private readonly IMessageBoxService _msgBoxService;
        private string ErrorCaption = "GarbeRen";
        private string FailedCommandMessage = "The command could not be completed successfully. Please contact support for assistance.";
        private string FailedGeneralMessage = "An unexpected error occurred. Please try again or contact support.";

        public MessageLogProviderService(IMessageBoxService msgBoxService)
        {
            _msgBoxService = msgBoxService;
        }

        public void ShowErrorDialogWhenUnhandledExceptionWithCriticalLevel()
        {
            _msgBoxService.Show(FailedCommandMessage, ErrorCaption, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        }
        /// <summary>
        /// The action is trimmed and inserted as " while &lt;action&gt;", so " saving the model "
        /// gives "An error occurred while saving the model."; a null or empty action leaves just
        /// "An error occurred."
        /// </summary>
        public void ShowErrorDialogWhenUnhandledExceptionWithErrorLevel(string action)
        {
            var actionSuffix = "";
            if(!string.IsNullOrEmpty(action))
            {
                actionSuffix = $" while {action.Trim()}";
               
            }
            string message = $"An error occurred{actionSuffix}. This error has been logged. Please contact support to initiate further investigation.";
            _msgBoxService.Show(message, ErrorCaption, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        }

        public void ShowErrorDialogForGeneralError()
        {
            _msgBoxService.Show(FailedGeneralMessage, ErrorCaption, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        }

        public void ShowWarningDialog(string message)
        {
            _msgBoxService.Show(message, ErrorCaption, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);

        }

        /// <summary>
        /// Exception.StackTrace is null for an exception that was never thrown, and interpolation
        /// renders that as empty text after "StackTrace: ".
        /// </summary>
        public string GetWarningMessage(Exception ex)
        {
            return $"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}";

        }

        public string GetErrorMessage(string locationError)
        {
            return $"Error in {locationError}.Execute";
        }

        public string GetInfoMessage(string locationInfo)
        {
            return $"Starting {locationInfo}...";
        }

        public void ShowXmlFileAccessError(string filePath, string action, Exception ex)
        {
            var errorType = "";
            var suggestion = "";

            // Matches the exact runtime type name, not by inheritance: FileNotFoundException and
            // DirectoryNotFoundException get their own cases although they derive from
            // IOException, while other IOException subclasses such as PathTooLongException fall to
            // default.
            switch (ex.GetType().Name)
            {
                case "FileNotFoundException":
                    errorType = "The file was not found.";
                    suggestion = "Please verify the file path is correct and the file exists.";
                    break;

                case "DirectoryNotFoundException":
                    errorType = "The directory containing the file was not found.";
                    suggestion = "Please verify the directory path is correct and exists.";
                    break;

                case "IOException":
                    errorType = $"The file may be locked by another process, unavailable on the network, or inaccessible.";
                    suggestion = "Please close any programs that may have the file open and try again. " +
                                "If the file is on a network drive, verify the connection is stable.";
                    break;

                case "UnauthorizedAccessException":
                    errorType = "Access to the file was denied.";
                    suggestion = "Please check that you have read/write permissions for this file and try again.";
                    break;

                case "XmlException":
                    errorType = "The file appears to be corrupted or contains invalid XML.";
                    suggestion = "Please verify the file is a valid GarbeRen XML file. You may need to restore from a backup.";
                    break;

                default:
                    // Only this branch puts the exception's own message into the dialog.
                    errorType = $"An unexpected error occurred: {ex.Message}";
                    suggestion = "Please contact support for assistance.";
                    break;
            }

            // Lays out four blocks separated by blank lines made of CRLF pairs: the failed action,
            // the file path, the reason and the suggestion.
            var message = $"Unable to {action} the GarbeRen configuration file:\r\n\r\n" +
                         $"File: {filePath}\r\n\r\n" +
                         $"Reason: {errorType}\r\n\r\n" +
                         $"{suggestion}";

            _msgBoxService.Show(message, ErrorCaption, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        }
    }
}
