/*
 * Defines the add-in's ribbon commands. Each class implements Revit's IExternalCommand, whose
 * Execute logs a usage label through Logger, does one action and reports Succeeded or Cancelled to
 * Revit. Most commands hand a fixed web or mail address to BackwardCompatibleFactory.ProcessStart.
 * The rest read the project's settings file through GarbeRenDefaults and pass it to SettingTools,
 * queue a project upgrade on an external event, or show a dockable palette. Shared state lives on
 * ExtApp.thisApp: the license flag, the current progress dialog and the palette panels.
 */
#region Namespaces

using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common;
using GarbeRen.Revit.Commands;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Web;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;


#endregion

namespace GarbeRen.Revit.Commands
{
    /// <summary>
    /// Opens the video help page. ReadOnly tells Revit the command will not modify the model, so no
    /// transaction may be started inside it; the same holds for every ReadOnly command in this
    /// file.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class VideosGarbeRen : IExternalCommand
    {
        #region Constructors

        /// <summary>
        /// Revit needs a public parameterless constructor to create the command; this one holds no
        /// state.
        /// </summary>
        public VideosGarbeRen()
        {
            
        }

        #endregion
        /// <summary>
        /// Revit calls this when the user runs the command. Succeeded only means that logging and
        /// the hand-off of the address did not throw; nothing here checks whether the page actually
        /// opened.
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                // The usage label is logged before any work, so a run that fails afterwards is
                // still recorded.
                Logger.LogEvent("GarbeRen - Videos");

                var app = commandData.Application;

                BackwardCompatibleFactory.ProcessStart("https://help.supportsite.example/garberen/videos/");
            }
            catch (Exception ex)
            {
                // Any failure inside the try, including one from the logger or the hand-off, is
                // logged as critical under the declaring class name, here VideosGarbeRen, and
                // reported to Revit as Cancelled; the message parameter is left as it came in.
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }
            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Opens the training page using the same log, hand-off and catch steps as VideosGarbeRen; only
    /// the label and the address differ.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class TrainingGarbeRen : IExternalCommand
    {
        #region Constructors

        public TrainingGarbeRen()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Training");

                var app = commandData.Application;

                BackwardCompatibleFactory.ProcessStart("https://help.supportsite.example/garberen/training/");
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Opens the documentation page; same steps as the other link commands.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class DocumentationGarbeRen : IExternalCommand
    {
        #region Constructors

        public DocumentationGarbeRen()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Documentation");

                var app = commandData.Application;

                BackwardCompatibleFactory.ProcessStart("https://help.supportsite.example/garberen/doc/");
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Opens a support e-mail draft whose subject carries the add-in's version, so the version
    /// string must be built before the address.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class EmailGarbeRen : IExternalCommand
    {
        #region Constructors

        public EmailGarbeRen()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Email Support");

                var app = commandData.Application;

                string toolVersion = "";
                // Beta builds report the file version of the loaded DLL, kept whole in whatever
                // format the build gave it.
                if (BackwardCompatibleFactory.IsBetaApp())
                {
                    Assembly assembly = Assembly.GetExecutingAssembly();
                    // FileVersionInfo reads the version resource of the file at assembly.Location,
                    // which can differ from the assembly identity version used in the release
                    // branch.
                    FileVersionInfo fileVersionInfo = FileVersionInfo.GetVersionInfo(assembly.Location);
                    toolVersion = fileVersionInfo.FileVersion;
                }
                else
                {
                    // Release builds use the assembly identity version, and the next line drops
                    // its last component.
                    toolVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                    toolVersion = toolVersion.Substring(0, toolVersion.LastIndexOf("."));
                }

                // The version is placed into the subject part of the mailto address, and the
                // result is handed off the same way as the web links.
                BackwardCompatibleFactory.ProcessStart("mailto:GARBEREN.SUPPORT@VENDORSITE.EXAMPLE?subject=GarbeRen for Revit v" + toolVersion + " Support Request");
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Opens the builders product page; same steps as the other link commands.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class BuildersSoftwareGarbeRen : IExternalCommand
    {
        #region Constructors

        public BuildersSoftwareGarbeRen()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Builder Software");

                var app = commandData.Application;

                BackwardCompatibleFactory.ProcessStart("https://www.vendorsite.example/solutions/software/builders");
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Opens the outdoor living product page; same steps as the other link commands.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class OutdoorLivingSoftwareGarbeRen : IExternalCommand
    {
        #region Constructors

        public OutdoorLivingSoftwareGarbeRen()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Outdoor Living Software");

                var app = commandData.Application;

                BackwardCompatibleFactory.ProcessStart("https://www.vendorsite.example/solutions/outdoor-living");
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }
            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Opens the component manufacturer product page; same steps as the other link commands.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class ComponentManufacturerSoftwareGarbeRen : IExternalCommand
    {
        #region Constructors

        public ComponentManufacturerSoftwareGarbeRen()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Component Manufacturer Software");

                var app = commandData.Application;

                BackwardCompatibleFactory.ProcessStart("https://www.vendorsite.example/products/connectors/ics");
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Opens the LBM product page; same steps as the other link commands.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class LBMSoftwareGarbeRen : IExternalCommand
    {
        #region Constructors

        public LBMSoftwareGarbeRen()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - LBM Software");

                var app = commandData.Application;

                BackwardCompatibleFactory.ProcessStart("https://www.vendorsite.example/solutions/software/lbm");
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Opens the specification software page; same steps as the other link commands.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class SpecificationSoftwareGarbeRen : IExternalCommand
    {
        #region Constructors

        public SpecificationSoftwareGarbeRen()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Specification Software");

                var app = commandData.Application;

                BackwardCompatibleFactory.ProcessStart("https://www.vendorsite.example/softwareandwebapplications/category");
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Starts the project upgrade. Manual mode means Revit wraps no transaction around the command.
    /// The actual upgrade runs later in UpgradeProjectHandler, so Execute returns Succeeded as soon
    /// as the request is queued, not when the upgrade finishes.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class UpgradeProjects : IExternalCommand
    {
        #region Constructors

        public UpgradeProjects()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Upgrade Project");

                var app = commandData.Application;

                // Without a valid license flag on the shared application object, the user sees an
                // error and Revit gets Cancelled before any dialog or event is created.
                if (ExtApp.thisApp.QlmValid == false)
                {
                    MessageBox.Show("Your license is not valid to perform this operation. Please manage your license and try again.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                    return Result.Cancelled;
                }

                Common.ProgressBarDialog pbd = new Common.ProgressBarDialog(0, 100, 0, "Upgrading Projects");
                // Only one progress dialog is tracked at a time. Any earlier one is closed before
                // the new one replaces it on ExtApp.thisApp, so repeated runs do not leave an
                // earlier dialog open.
                if (ExtApp.thisApp.ProgressDialog != null) ExtApp.thisApp.ProgressDialog.Close();
                ExtApp.thisApp.ProgressDialog = pbd;
                // The handler receives the dialog now and, after ExternalEvent.Create, a reference
                // to the event that wraps it; the event has to exist before it can be stored,
                // hence this order.
                var handler = new UpgradeProjectHandler(pbd);
                ExternalEvent exEvent = ExternalEvent.Create(handler);
                handler.exEvent = exEvent;
                // Setting the Win32 owner to Revit's main window ties the WPF dialog to Revit, so
                // it stays above Revit and minimizes with it.
                var helper = new WindowInteropHelper(pbd);
                helper.Owner = app.MainWindowHandle;
                // Raise only queues the request. Revit calls the handler once it is idle and the
                // API can be used, which happens after this Execute has returned.
                exEvent.Raise();
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Uploads the active model to the cloud using the project's settings file. Manual mode means
    /// Revit wraps no transaction around the call into SettingTools.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class UploadCloudModel : IExternalCommand
    {
        #region Constructors

        public UploadCloudModel()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Upload");

                var app = commandData.Application;
                // ActiveUIDocument is read inside the try, so running this with no open project
                // ends in the catch and returns Cancelled.
                Document document = commandData.Application.ActiveUIDocument.Document;

                // Get settings file path
                string settingsFilePath = GarbeRenDefaults.GetGarbeRenXML(document);

                // Ensure the settings file exists
                if (string.IsNullOrEmpty(settingsFilePath) || File.Exists(settingsFilePath) == false)
                {
                    // A null, empty or missing settings path stops the command here, before any
                    // upload setting is read.
                    MessageBox.Show("The cloud model settings appear to be misconfigured. Please correct these settings and try again.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                    return Result.Cancelled;
                }

                // The flag for including non-Revit files comes from the same settings file and is
                // passed unchanged to the upload.
                bool includeNonRevitFiles = GarbeRenXml.GetAutodeskDocsIncludeNonRevitFileInACCUploadSettings(settingsFilePath);

                SettingTools.UploadCloudModel(app, document, settingsFilePath, includeNonRevitFiles);
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }
        #region Methods


        #endregion
    }

    /// <summary>
    /// Downloads the project's XML files. Unlike the upload and link commands, it confirms success
    /// to the user with a message box after the try.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class DownloadXmlFiles : IExternalCommand
    {
        #region Constructors

        public DownloadXmlFiles()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // These two lines sit outside the try. An exception here, such as one caused by having
            // no active document, is therefore not logged by the catch below and goes straight to
            // Revit.
            UIApplication app = commandData.Application;
            Document document = commandData.Application.ActiveUIDocument.Document;

            try
            {
                Logger.LogEvent("GarbeRen - Download XML");

                // Get settings file path
                string settingsFilePath = GarbeRenDefaults.GetGarbeRenXML(document);

                // InitializeProject and the folder check each return false to stop the command; on
                // a false result this method returns Cancelled and shows no message of its own.
                if (SettingTools.InitializeProject(document, settingsFilePath) == false) return Result.Cancelled;

                // Checks if a folder is selected to navigate to the files if the setting to download autodesk files is selected
                if (SettingTools.CheckAutodeskDocsFolderSelection(settingsFilePath) == false) return Result.Cancelled;

                // Each Include setting is fetched as stored and converted with
                // Conversions.ToBoolean, which accepts values such as True or False. A value it
                // cannot convert throws InvalidCastException, which the catch below turns into
                // Cancelled.
                var includeGarberenXmlSetting = SettingTools.GetAppSetting("IncludeGarberenXML");
                var includeUserXmlSetting = SettingTools.GetAppSetting("IncludeUserXML");
                var includeHistoryXmlSetting = SettingTools.GetAppSetting("IncludeHistoryXML");
                var includeConnectPendingDatabase = SettingTools.GetAppSetting("IncludeConnectPendingDatabase");
                // The four converted flags select which sets of files are downloaded; the two
                // trailing empty strings are passed as given.
                if (!SettingTools.DownloadXMLFiles(settingsFilePath, Conversions.ToBoolean(includeGarberenXmlSetting), Conversions.ToBoolean(includeUserXmlSetting), Conversions.ToBoolean(includeHistoryXmlSetting), Conversions.ToBoolean(includeConnectPendingDatabase), "", ""))
                {
                    // On a false result the shared error box is shown and the success message
                    // below is skipped.
                    APSTools.ShowErrorMessage();
                    return Result.Cancelled;
                }
            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            // Reached only when every step above has passed, because each failure path returns
            // earlier.
            MessageBox.Show("The command has completed successfully.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);

            return Result.Succeeded;
        }
    }

    /// <summary>
    /// Handles the upload direction, with the same settings lookup, checks and order as
    /// DownloadXmlFiles, and the same success message.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class UploadXmlFiles : IExternalCommand
    {
        #region Constructors

        public UploadXmlFiles()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // As in the download command, these lines run outside the try, so their exceptions are
            // not logged by the catch below.
            UIApplication app = commandData.Application;
            Document document = commandData.Application.ActiveUIDocument.Document;

            try
            {
                Logger.LogEvent("GarbeRen - Upload XML");

                // Get settings file path
                string settingsFilePath = GarbeRenDefaults.GetGarbeRenXML(document);

                if (SettingTools.InitializeProject(document, settingsFilePath) == false) return Result.Cancelled;

                // Checks if a folder is selected to navigate to the files if the setting to download autodesk files is selected
                if (SettingTools.CheckAutodeskDocsFolderSelection(settingsFilePath) == false) return Result.Cancelled;

                var includeGarberenXmlSetting = SettingTools.GetAppSetting("IncludeGarberenXML");
                var includeUserXmlSetting = SettingTools.GetAppSetting("IncludeUserXML");
                var includeHistoryXmlSetting = SettingTools.GetAppSetting("IncludeHistoryXML");
                var includeConnectPendingDatabase = SettingTools.GetAppSetting("IncludeConnectPendingDatabase");
                // Takes the same four flags as the download, followed by three trailing empty
                // strings instead of two.
                if (!SettingTools.UploadXMLFiles(settingsFilePath, Conversions.ToBoolean(includeGarberenXmlSetting), Conversions.ToBoolean(includeUserXmlSetting), Conversions.ToBoolean(includeHistoryXmlSetting), Conversions.ToBoolean(includeConnectPendingDatabase), "", "", ""))
                {
                    APSTools.ShowErrorMessage();
                    return Result.Cancelled;
                }

            }
            catch (Exception ex)
            {
                Logger.HandleAndLogCriticalException($"Unhandled exception in {MethodBase.GetCurrentMethod().DeclaringType.Name}", ex);
                return Result.Cancelled;
            }

            MessageBox.Show("The command has completed successfully.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);

            return Result.Succeeded;
        }
    }

    /// <summary>
    /// Shows the options palette and refreshes its contents.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class EditOptions : IExternalCommand
    {
        #region Constructors

        public EditOptions()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Logger.LogEvent("GarbeRen - Options Palette");

                UIApplication uiapp = commandData.Application;

                // The pane is looked up by the GUID string stored in GarbeRenDefaults.
                // GetDockablePane throws when no pane with that id is registered, and the catch
                // reports that as an unregistered palette.
                DockablePaneId dpid = new DockablePaneId(new Guid(GarbeRenDefaults.EditOptionsPaletteId));
                DockablePane dp = uiapp.GetDockablePane(dpid);
                dp.Show();

                // Refreshes the panel object kept on ExtApp.thisApp after the pane is shown. Any
                // exception from this step also lands in the catch and produces the same message.
                ExtApp.thisApp.EditOptionsPanel.RefreshAll();
            }
            catch (Exception ex)
            {
                // Every failure, not only a missing registration, shows this message and is logged
                // as a plain error rather than a critical one.
                MessageBox.Show("The Options Palette has not been registered. Please close all open projects or restart Revit.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                Logger.LogError("Execute", ex);
            }
            // Returns Succeeded even after a failure, so Revit reports no failure of its own.
            return Result.Succeeded;
        }
    }

    /// <summary>
    /// Shows the Quick Sheets palette, using the same lookup, refresh and error handling as
    /// EditOptions.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class QuickSheets : IExternalCommand
    {
        #region Constructors

        public QuickSheets()
        {
            
        }

        #endregion
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                // This log label differs from the GarbeRen prefix used by the other commands, so
                // log searches for this command must use this label.
                Logger.LogEvent("Master Set Tools - Quick Sheets");

                UIApplication uiapp = commandData.Application;

                // A Guid built from a malformed id string throws here, and that also ends in the
                // catch with the unregistered-palette message.
                DockablePaneId dpid = new DockablePaneId(new Guid(GarbeRenDefaults.QuickSheetsPaletteId));
                DockablePane dp = uiapp.GetDockablePane(dpid);
                dp.Show();

                ExtApp.thisApp.QuickSheetsPanel.RefreshAll();
            }
            catch (Exception ex)
            {
                MessageBox.Show("The Quick Sheets Palette has not been registered. Please close all open projects or restart Revit.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                Logger.LogError("Execute", ex);
            }
            // Like EditOptions, this reports Succeeded whether or not the palette opened.
            return Result.Succeeded;
        }
    }
}
