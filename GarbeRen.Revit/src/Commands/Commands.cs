/*
 * Four add-in commands: one shows the About dialog and writes its validity result back onto
 * ExtApp.thisApp, and the other three each open a web page through
 * BackwardCompatibleFactory.ProcessStart. Each command logs an event name first and wraps its work
 * in a try block, turning any caught exception into a critical log entry and Result.Failed rather
 * than letting it reach Revit. All are marked with the Manual transaction mode, yet none of them
 * opens a transaction.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Views;
using System;
using System.Reflection;
using System.Windows;
using System.Diagnostics;

using GarbeRen.Revit.AutoDesk_Platform_Services;

namespace GarbeRen.Revit.Commands
{
    [Transaction(TransactionMode.Manual)]
    public class AboutGarbeRen : IExternalCommand
    {
        #region Public Methods

        /// <summary>
        ///     Execute
        /// </summary>
        public Result Execute(
            ExternalCommandData commandData,
            ref string message,
            ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Manage License");
                UIApplication uiApp = commandData.Application;

                string version = "";

                // Beta builds show the FileVersion string from the assembly file's metadata as-is;
                // other builds derive the text from the assembly version below.
                if (BackwardCompatibleFactory.IsBetaApp())
                {
                    // Assembly.Location supplies the path that FileVersionInfo reads.
                    var assembly = Assembly.GetExecutingAssembly();
                    var fileVersionInfo = FileVersionInfo.GetVersionInfo(assembly.Location);
                    version = fileVersionInfo.FileVersion;
                }
                else
                {
                    // Get current assembly version
                    version = Assembly.GetExecutingAssembly().GetName().Version.ToString();

                    // We only want the first three digits
                    version = version.Substring(0, version.LastIndexOf("."));
                }

                // The trailing true is passed to the About constructor unchanged, along with lv,
                // the QLM settings path and the release-notes address.
                var manageLicenseForm = new GarbeRen.Common.Views.About(
                    ExtApp.thisApp.lv,
                    version,
                    ExtApp.thisApp.QlmSettingsFilePath,
                    ExtApp.thisApp.ReleaseNotesURL, true);
                // ShowDialog is modal, so the validity read below happens only after the user
                // closes the dialog.
                manageLicenseForm.ShowDialog();

                // Update license state as showing dialog may have changed the validity of the license
                ExtApp.thisApp.QlmValid = manageLicenseForm.IsValid;
                // Only the invalid case acts here by hiding the add-in's panels; a valid result
                // leaves the panels as they are.
                if (!ExtApp.thisApp.QlmValid) ExtApp.thisApp.HideGarbeRenPanels(uiApp);

                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                // Every failure in the About flow, including one from the dialog, is logged as
                // critical and reported to Revit as a failed command.
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AboutGarbeRen)}", ex);
                return Result.Failed;
            }
        }

        #endregion Public Methods
    }

    [Transaction(TransactionMode.Manual)]
    public class MarketPlaceGarbeRen : IExternalCommand
    {
        #region Public Methods

        /// <summary>
        ///     Execute
        /// </summary>
        public Result Execute(
            ExternalCommandData commandData,
            ref string message,
            ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Marketplace");
                UIApplication uiApp = commandData.Application;
                // Opens the marketplace page through the compatibility wrapper instead of calling
                // Process.Start directly.
                BackwardCompatibleFactory.ProcessStart("https://help.vendor.example/marketplace/");
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(MarketPlaceGarbeRen)}", ex);
                return Result.Failed;
            }
        }

        #endregion Public Methods
    }

    [Transaction(TransactionMode.Manual)]
    public class ReleaseNotesGarbeRen : IExternalCommand
    {
        #region Public Methods

        /// <summary>
        ///     Execute
        /// </summary>
        public Result Execute(
            ExternalCommandData commandData,
            ref string message,
            ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Release Notes");
                UIApplication uiApp = commandData.Application;
                // Opens the release-notes page; any error from launching it ends in the catch
                // below.
                BackwardCompatibleFactory.ProcessStart("https://help.vendor.example/garberen/release-notes/");
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(ReleaseNotesGarbeRen)}", ex);
                return Result.Failed;
            }
        }

        #endregion Public Methods
    }

    [Transaction(TransactionMode.Manual)]
    public class DownloadsGarbeRen : IExternalCommand
    {
        #region Public Methods

        /// <summary>
        ///     Execute
        /// </summary>
        public Result Execute(
            ExternalCommandData commandData,
            ref string message,
            ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Downloads");
                UIApplication uiApp = commandData.Application;
                // Opens the downloads page the same way as the other link commands.
                BackwardCompatibleFactory.ProcessStart("https://help.vendor.example/garberen/downloads/");
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                // As in the other commands, the exception is logged under the class name and the
                // command reports Failed.
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(DownloadsGarbeRen)}", ex);
                return Result.Failed;
            }
        }

        #endregion Public Methods
    }
}
