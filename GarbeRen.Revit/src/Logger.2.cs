using GarbeRen.Logging;
using GarbeRen.Revit.Helpers;
using System;
using System.Collections.Generic;
using System.Windows;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Static facade over LogService._logger; every log call is silently skipped while that logger
    /// is null, so logging before it is set up loses the entry without error.
    /// </summary>
    public class Logger
    {
        /// <summary>
        /// Shared by all Logger calls; replacing it swaps both dialog display and message
        /// formatting in one place.
        /// </summary>
        public static IMessageLogProviderService messageLogProvider = new MessageLogProviderService(new MessageBoxService());
        public Logger() { }

        /// <summary>
        /// Shows the dialog before logging, so the user sees the failure even if logging is
        /// skipped.
        /// </summary>
        public static void HandleAndLogCriticalException(string message, Exception ex)
        {
            messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithCriticalLevel();
            LogCritical(message, ex);
        }

        public static void LogCritical(string locationError, Exception ex)
        {
            // The message is built from the location name, so it reads "Error in
            // {locationError}.Execute"; the exception is passed along separately.
            if (LogService._logger != null) LogService._logger.LogCritical(messageLogProvider.GetErrorMessage(locationError), ex);
        }

        public static void LogWarning(Exception ex)
        {
            // Folds the message and stack trace into a single warning string; the exception object
            // itself is not passed on.
            if (LogService._logger != null) LogService._logger.LogWarning(messageLogProvider.GetWarningMessage(ex));
        }

        /// <summary>
        /// Log a plain string warning.
        /// </summary>
        public static void LogWarning(string message)
        {
            if (LogService._logger != null) LogService._logger.LogWarning(message);
        }
        public static void LogError(string locationError, Exception ex)
        {
            if (LogService._logger != null) LogService._logger.LogError(messageLogProvider.GetErrorMessage(locationError), ex);
        }

        /// <summary>
        /// Detects exceptions thrown when Revit API calls are executed outside of API context,
        /// e.g. from a background thread. The known message signatures contain
        ///   "outside of API context"
        ///   "outside of a standard API execution"
        /// </summary>
        public static bool IsRevitApiContextException(Exception ex)
        {
            // Matching is case-insensitive on substrings, so wrapped messages still match;
            // exceptions thrown with any other wording return false.
            if (ex == null) return false;
            string msg = ex.Message;
            return msg.IndexOf("outside of API context", StringComparison.OrdinalIgnoreCase) >= 0
                || msg.IndexOf("outside of a standard API execution", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        public static void LogInfo(string locationInfo)
        {
            if (LogService._logger != null) LogService._logger.LogInformation(messageLogProvider.GetInfoMessage(locationInfo));
        }

        public static void LogEvent(string eventName)
        {
            if (LogService._logger != null) LogService._logger.LogEvent(eventName);
        }

        public static void LogDebug(string message, Dictionary<string, string> properties = null) { if (LogService._logger != null) LogService._logger.LogDebug(message, properties); }
        public static void LogTrace(string message, Dictionary<string, string> properties = null) { if (LogService._logger != null) LogService._logger.LogTrace(message, properties); }

        /// <summary>
        /// Handles XML file access errors by showing user feedback and logging a warning.
        /// </summary>
        /// <param name="filePath">Path to the XML file that caused the error</param>
        /// <param name="action">Description of what was being attempted</param>
        /// <param name="ex">The exception that occurred</param>
        public static void HandleXmlFileError(string filePath, string action, Exception ex)
        {
            // The dialog is modal, so the warning is written only after the user dismisses it.
            messageLogProvider.ShowXmlFileAccessError(filePath, action, ex);
            // Log as a warning to reduce user concern while still capturing details
            LogWarning($"XML file {action} failed for '{filePath}': {ex.GetType().Name} - {ex.Message}");
        }
    }
}
