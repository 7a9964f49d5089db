/*
 * Wires the add-in into Revit's startup and shutdown and opens its option windows. AppInit runs
 * once Revit finishes initializing. It builds a per-version log file path, loads appsettings.json,
 * reads company and product names from license info obtained through lv.QlmLicenseObject, starts
 * LogService and, when configured, PostHog analytics. OnShutdown reverses this: it flushes
 * analytics, deletes temp job folders, deactivates lv when floating and unregisters the updater.
 * Each Show method builds a WPF window, pairs it with a handler wrapped in a Revit ExternalEvent,
 * parents it to Revit's main window and shows it; several keep the window in an ExtApp field that
 * each call overwrites.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using GarbeRen.Revit.Views;
using GarbeRen.Revit.Models;
using System.Windows;
using Microsoft.VisualBasic.CompilerServices;
using System.ComponentModel;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Category = Autodesk.Revit.DB.Category;
using RuntimeHelpers = System.Runtime.CompilerServices.RuntimeHelpers;
using TextBox = System.Windows.Controls.TextBox;
using System.Linq;
using Microsoft.Extensions.Configuration;
using GarbeRen.Logging;
using GarbeRen.Common.QLM;
using GarbeRen.Revit.Views.Helpers.EraxLicense;
using QlmLicenseLib;
using Environment = System.Environment;

namespace GarbeRen.Revit;

public partial class ExtApp : IExternalApplication
{
    /// <summary>
    /// Handler for Revit's application-initialized event. The sender is expected to be the Revit
    /// Application object, and the GetNameOfRevitApp, GetVersionOfRevitApp and GetUserName helpers
    /// read names from it. The steps run in a fixed order: the log directory and log path must
    /// exist in config before LogService.Initialize reads it, and the analytics step logs through
    /// Logger, so it comes after logging starts.
    /// </summary>
    private void AppInit(object sender, ApplicationInitializedEventArgs e)
        {
            // One try covers every step, so an exception anywhere stops the rest. If the license
            // lookup fails, for example, LogService.Initialize and analytics are skipped. If only
            // the analytics step throws, logging is already running.
            try
            {
                // Initialize logging
                // Get assembly information
                Assembly currentAssembly = Assembly.GetExecutingAssembly();
                // For a four-part assembly version such as 2025.6.9.0, the cut below keeps
                // everything before the last dot. That gives 2025.6.9, which is used in the log
                // file name, the logging context and the analytics properties.
                string appVersion = currentAssembly.GetName().Version.ToString();
                
                // Remove build number from version (e.g "2025.6.9.0" -> "2025.6.9")
                appVersion = appVersion.Substring(0, appVersion.LastIndexOf("."));
                
                // Get the directory where our assembly is located
                string assemblyLocation = Path.GetDirectoryName(currentAssembly.Location);
                
                // Get LocalAppData path
                string localAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                
                // Create log directory structure
                string logDirectory = Path.Combine(localAppData, "GarbeRen", "GarbeRen for Revit", "Logs");
                // The folder sits under the current user's LocalAppData, so each Windows user gets
                // a separate log folder.
                if (!Directory.Exists(logDirectory))
                {
                    // CreateDirectory also creates any missing GarbeRen parent folders under
                    // LocalAppData.
                    Directory.CreateDirectory(logDirectory);
                }
                
                // Load configuration from appsettings.json
                IConfigurationRoot config = new ConfigurationBuilder()
                    .SetBasePath(assemblyLocation)
                    .AddJsonFile("appsettings.json", optional: false, reloadOnChange: true)
                    .Build();
                    
                // Overrides the log path in memory only; appsettings.json on disk is not changed.
                // With assembly 2025.6.9.0, the file name becomes
                // LSR-2025.6.9_<VersionName>_<VersionBuild>.log, so each add-in version and each
                // Revit version writes to its own file. When the sender is not a Revit
                // Application, the helpers fall back to Revit and 0.0.0.0.
                config["Logging:FileLogging:LogFilePath"] = Path.Combine(
                    logDirectory, 
                    $"LSR-{appVersion}_{GetNameOfRevitApp(sender)}_{GetVersionOfRevitApp(sender)}.log");

                // errmsg and status are filled by GetLicenseInfo through its out parameters; this
                // method does not read them afterwards.
                string errmsg = string.Empty;
                // The license object comes from lv, so lv must be set up before Revit raises this
                // event.
                QlmLicense m_QlmLicenseObject = lv.QlmLicenseObject;
            
                string LicData = string.Empty;
                string key = lv.ActivationKey;
                bool force = false;
                string status = "";
                // Looks up license info with no license data, the activation key held by lv, and
                // force set to false. Only the Company and ProductName of the result are used
                // below, as the identity for logging and analytics. A null result would throw on
                // the next line and fall through to the catch block.
                ILicenseInfo licInfo = m_QlmLicenseObject.GetLicenseInfo(LicData, key, force,  out errmsg, out status);
                string companyName = licInfo.Company;
                string productName = licInfo.ProductName;

                // username is not passed on to LogService or to analytics below.
                string username = GetUserName(sender);
                // Initializes logging with the config that now holds the per-version file path,
                // plus the license and Revit identity.
                LogService.Initialize(
                    config,
                    companyName,
                    productName,
                    appVersion,
                    GetNameOfRevitApp(sender),
                    GetVersionOfRevitApp(sender));

                // Optional analytics initialization (PostHog), disabled when not configured
                var posthogService = PostHog.PostHogServiceFactory.CreateIfEnabled(config);
                // CreateIfEnabled returns null when analytics is disabled or not configured in
                // appsettings.json, and no analytics service is registered then. As a result,
                // AnalyticsService.IsInitialized in OnShutdown stays false and no flush is
                // attempted.
                if (posthogService != null)
                {
                    // Wraps the PostHog service in an adapter so Common.Helpers.AnalyticsService
                    // can hold it.
                    var analyticsService = new Services.PostHogAnalyticsAdapter(posthogService);
                    Common.Helpers.AnalyticsService.Initialize(analyticsService);
                    // Associates this installation with a company group keyed by the licensed
                    // company name. The product name and trimmed add-in version are attached as
                    // group properties.
                    Common.Helpers.AnalyticsService.GroupIdentify(
                        "company",
                        companyName,
                        new Dictionary<string, string>
                        {
                            ["application_name"] = productName,
                            ["application_version"] = appVersion
                        });
                    Logger.LogDebug("PostHog analytics initialized", new Dictionary<string, string>
                    {
                        ["company"] = companyName,
                        ["application"] = productName,
                        ["version"] = appVersion
                    });
                }
                else
                {
                    Logger.LogDebug("PostHog analytics disabled or not configured");
                }
            }
            catch (Exception ex)
            {
                // Records the exception in the Visual Basic runtime error state for the duration
                // of the handler, and clears it afterwards.
                ProjectData.SetProjectError(ex);
                // Initialization failures are shown to the user in a message box rather than
                // rethrown, so Revit keeps running without logging or analytics.
                MessageBox.Show(
                    $"Error initializing logging: {ex.Message}",
                    "GarbeRen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Register our Data Access Layer Services
        /// </summary>
        private void InitDataAccessLayerServices()
        {
            // Sets shared static services that other parts of the add-in read later. OnShutdown,
            // for example, reads the KeepInTempFolder setting through SettingTools.
            try
            {
                // Assigned before the DAOs, in the same try; if this constructor throws, the DAO
                // fields below are not assigned.
                Common.GarbeRenXml.garbeRenXmlStateService = new GarbeRenXmlStateService();

                // Register our DAOs(Data Access Objects)
                optionSetFileDao = new OptionSetFileDao();
                // SettingTools.GetAppSetting in OnShutdown reads settings through this DAO.
                SettingTools.appSetting = new AppSettingDao();

            }
            catch (Exception ex)
            {
                // Same pattern as in AppInit: set the Visual Basic error state, report the failure
                // in a message box, then clear the error state.
                ProjectData.SetProjectError(ex);
                MessageBox.Show(
                    $"Error initializing data access layer services: {ex.Message}",
                    "GarbeRen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Handler for AppDomain assembly resolution. Returning null tells the runtime that this
        /// handler cannot supply the requested assembly. OnShutdown detaches it.
        /// </summary>
        private Assembly OnResolveAssembly(object sender, ResolveEventArgs args)
        {
            return null;
        }

        /// <summary>
        /// Returns the Revit user name when the sender is a Revit Application with a non-empty
        /// Username. Otherwise it returns an empty string.
        /// </summary>
        private static string GetUserName(object sender)
        {
            string userName = "";

            if (sender is Autodesk.Revit.ApplicationServices.Application app && !string.IsNullOrEmpty(app.Username))
            {
                userName = app.Username;
            }

            return userName;
        }

        /// <summary>
        /// Returns the Revit VersionName when the sender is a Revit Application, and the literal
        /// Revit otherwise. The value ends up in the log file name and in the logging context.
        /// </summary>
        private static string GetNameOfRevitApp(object sender)
        {
            string revitAppName = "Revit";

            if (sender is Autodesk.Revit.ApplicationServices.Application app)
            {
                revitAppName = app.VersionName;
            }

            return revitAppName;
        }

        private static string GetVersionOfRevitApp(object sender)
        {
            string revitAppVersion = "0.0.0.0";

            if (sender is Autodesk.Revit.ApplicationServices.Application app)
            {
                revitAppVersion = app.VersionBuild;
            }

            return revitAppVersion;
        }

        /// <summary>
        /// Handles RevitShutdown(send license checkin request if floating)
        /// </summary>
        /// <param name="a"></param>
        /// <returns></returns>
        public Result OnShutdown(UIControlledApplication a)
        {
            // A newly created delegate can detach the handler because delegates compare equal when
            // they share the same target and method.
            AppDomain currentDomain = AppDomain.CurrentDomain;
            currentDomain.AssemblyResolve -= new ResolveEventHandler(OnResolveAssembly);
            
            // Closes the scope box editing window only if one was created and is still visible.
            if (EditScopeBoxOpt != null && EditScopeBoxOpt.IsVisible)
            {
                EditScopeBoxOpt.Close();
            }
            
            // Temp job folders are deleted unless the KeepInTempFolder app setting converts to
            // true. The setting is read through SettingTools.appSetting, which
            // InitDataAccessLayerServices assigns.
            if (!Conversions.ToBoolean(SettingTools.GetAppSetting("KeepInTempFolder")))
            {
                foreach (string folder in TempJobFolders)
                {
                    // Each folder has its own try, so one folder that cannot be deleted is logged
                    // as a warning and the loop moves on to the next.
                    try
                    {
                        var di = new DirectoryInfo(folder);
                        // Passing true deletes the folder recursively, including all files and
                        // subfolders.
                        di.Delete(true);
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        var exception = ex;
                        Logger.LogWarning(exception);
                        ProjectData.ClearProjectError();
                    }
                }
            }

            // Calls lv.Deactivate only when lv.IsFloating() returns true.
            if (lv.IsFloating()) { lv.Deactivate(); }
            // Unregister from Modeless Updater
            if (_solTableSizeUpdater != null) { UpdaterRegistry.UnregisterUpdater(_solTableSizeUpdater.GetUpdaterId()); }
            
            // Flush PostHog analytics to ensure queued events are sent before shutdown
            try
            {
                // Skipped when AppInit did not initialize analytics, for example when it was
                // disabled in configuration.
                if (Common.Helpers.AnalyticsService.IsInitialized)
                {
                    try
                    {
                        // Blocks Revit's shutdown thread until queued analytics events are sent.
                        // GetAwaiter().GetResult() rethrows the original exception rather than an
                        // AggregateException, so the outer catch sees it directly.
                        Common.Helpers.AnalyticsService.FlushAsync().GetAwaiter().GetResult();
                        Logger.LogDebug("PostHog analytics flushed on shutdown");
                    }
                    finally
                    {
                        // In a finally block, so the analytics service is shut down even when the
                        // flush throws.
                        Common.Helpers.AnalyticsService.Shutdown();
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var exception = ex;
                // Flush failures are only logged at debug level, so they do not interrupt Revit's
                // shutdown.
                Logger.LogDebug($"PostHog analytics flush failed on shutdown: {exception.Message}");
                ProjectData.ClearProjectError();
            }
            
            // Reports success to Revit once all steps above have finished.
            return Result.Succeeded;
        }

        /// <summary>
        /// Shows Solve History Modeless Window
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowSolveHistory(UIApplication uiapp)
        {
            // Requires an active document, since ActiveUIDocument is dereferenced right away.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;

            // create handler instance and external event
            SolveHistory solveDialog = new SolveHistory();
            // Modeless windows cannot call the Revit API directly. The window raises exEvent
            // instead, and Revit then runs this handler's Execute in a valid API context.
            SolveHistoryHandler solveHandler = new SolveHistoryHandler();
            ExternalEvent exEvent = ExternalEvent.Create(solveHandler);

            // set the event and put it into the argument
            solveDialog.m_Handler = solveHandler;
            solveDialog.m_ExEvent = exEvent;

            // Fill window with data
            solveDialog.RefreshAll();

            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow = new System.Windows.Interop.WindowInteropHelper(
                solveDialog);
            // Setting the owner to Revit's main window handle keeps this WPF window above Revit
            // and ties it to Revit's window, such as minimizing along with it.
            parentWindow.Owner = uiapp.MainWindowHandle;

            // Show Modeless
            solveDialog.Show();
        }

        /// <summary>
        /// Shows Dynomite Modeless Window
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowDynomite(UIApplication uiapp)
        {
            // Same pattern as ShowSolveHistory, except that no RefreshAll call is made before
            // showing the window.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;

            // create handler instance and external event
            Dynomite dynomiteDialog = new Dynomite();
            // The handler and its ExternalEvent are created together; the window stores both and
            // raises the event to run the handler.
            DynomiteHandler dynomiteHandler = new DynomiteHandler();
            ExternalEvent exEvent = ExternalEvent.Create(dynomiteHandler);

            // set the event and put it into the argument
            dynomiteDialog.m_Handler = dynomiteHandler;
            dynomiteDialog.m_ExEvent = exEvent;

            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow = new System.Windows.Interop.WindowInteropHelper(
                dynomiteDialog);
            parentWindow.Owner = uiapp.MainWindowHandle;

            // Show Modeless
            dynomiteDialog.Show();
        }

        /// <summary>
        /// Shows Option Browser Modeless Window
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowOptionBrowser(UIApplication uiapp)
        {
            // Resolves the lspec XML path for the active document once, before the window is
            // built, and passes it to the window.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            // create window instance
            OptionBrowser optionBrowser = new OptionBrowser();
            // Pass lspec path to window
            optionBrowser.lspecFile = lspecFile;

            // The category list is filled before RefreshAll runs.
            optionBrowser.Categories = new ObservableCollection<Models.CategoryModel>();
            // The range variable is typed object and each item is cast to Category, so an item of
            // another type would throw InvalidCastException. Categories are sorted by Name with
            // the default string comparer.
            foreach (Category tmpCat in
                     from object tmpCat in doc.Settings.Categories
                     orderby ((Category) tmpCat).Name
                     select (Category) tmpCat)
            {
                // Each document category is wrapped in a CategoryModel, with true passed as the
                // second constructor argument.
                optionBrowser.Categories.Add(new Models.CategoryModel(tmpCat, true));
            }

            // create handler instance and external event
            OptionBrowserHandler obHandler = new OptionBrowserHandler();
            // Revit runs obHandler when the window raises exEvent.
            ExternalEvent exEvent = ExternalEvent.Create(obHandler);

            // set the event and put it into the argument
            optionBrowser.m_Handler = obHandler;
            optionBrowser.m_ExEvent = exEvent;

            // Initialize TreeView
            optionBrowser.RefreshAll();

            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow = new System.Windows.Interop.WindowInteropHelper(
                optionBrowser);
            parentWindow.Owner = uiapp.MainWindowHandle;

            // Show Modeless
            optionBrowser.Show();
        }

        /// <summary>
        /// Shows Batch Option Browser Modeless Window
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowBatchOptionBrowser(UIApplication uiapp)
        {
            // Same setup as ShowOptionBrowser, but no category list is built.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            // create window instance
            BatchOptionBrowser batchOptionBrowser = new BatchOptionBrowser();
            // Pass lspec path to window
            batchOptionBrowser.lspecFile = lspecFile;

            // create handler instance and external event
            BatchOptionBrowserHandler bobHandler = new BatchOptionBrowserHandler();
            // Revit runs bobHandler when the window raises exEvent.
            ExternalEvent exEvent = ExternalEvent.Create(bobHandler);

            // set the event and put it into the argument
            batchOptionBrowser.m_Handler = bobHandler;
            batchOptionBrowser.m_ExEvent = exEvent;

            // Initialize TreeView
            batchOptionBrowser.RefreshAll();

            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow = new System.Windows.Interop.WindowInteropHelper(
                batchOptionBrowser);
            parentWindow.Owner = uiapp.MainWindowHandle;

            // Show Modeless
            batchOptionBrowser.Show();
        }

        /// <summary>
        /// Shows dialog for editing Object Options
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowSelObjectOptDialog(UIApplication uiapp, List<ObjectOpt> Opts, int ElemCount)
        {
            // Opens the option selection window for the currently selected elements.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            // Stored in the SelObjectOpt field, which replaces any earlier window reference. The
            // window is bound to the document's active view.
            SelObjectOpt = new SelObjectOpt(doc.ActiveView);
            // The ObservableCollection is built from the passed list's items; adding to or
            // removing from the list afterwards does not change the window's collection.
            SelObjectOpt.Opts = new ObservableCollection<ObjectOpt>(Opts);
            SelObjectOpt.SelElemCount = ElemCount;
            // create handler instance and external event
            SelObjectOptHandler soHandler = new SelObjectOptHandler();
            // Revit runs soHandler when the window raises exEvent.
            ExternalEvent exEvent = ExternalEvent.Create(soHandler);
            // set the event and put it into the argument
            SelObjectOpt.m_Handler = soHandler;
            SelObjectOpt.m_ExEvent = exEvent;
            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(SelObjectOpt);
            parentWindow.Owner = uiapp.MainWindowHandle;
            // Show Modeless
            SelObjectOpt.Show();
        }
        
        /// <summary>
        /// Shows dialog for editing Object Options
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowEditObjectOptDialog(UIApplication uiapp, ObjectOpt EditOpt)
        {
            // Opens the editing window for a single object option.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            // Stored in the EditObjectOpt field, which replaces any earlier reference.
            EditObjectOpt = new EditObjectOpt(doc.ActiveView);
            EditObjectOpt.EditOpt = EditOpt;
            // The original option is read again from EditOpt.Elem through OptionTools rather than
            // taken from EditOpt, so the window has a separate baseline for the stored state next
            // to the one being edited.
            EditObjectOpt.OriginalOpt = OptionTools.GetObjectOption(EditOpt.Elem);
            EditObjectOpt.SelElemCount = EditOpt.Elems.Count;
            // create handler instance and external event
            EditObjectOptHandler eoHandler = new EditObjectOptHandler();
            ExternalEvent exEvent = ExternalEvent.Create(eoHandler);
            // set the event and put it into the argument
            EditObjectOpt.m_Handler = eoHandler;
            EditObjectOpt.m_ExEvent = exEvent;
            // Pass lspec path to window
            EditObjectOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(EditObjectOpt);
            parentWindow.Owner = uiapp.MainWindowHandle;
            // Show Modeless
            EditObjectOpt.Show();
        }
        
        /// <summary>
        /// Shows dialog for editing IntAutoDimLine
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowEditIntAutoDimLineDialog(UIApplication uiapp, IntAutoDimLine iadl)
        {
            // lspecFile is computed here but not passed to this window.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            // Stored in the EditIntAutoDimLine field, which replaces any earlier reference.
            EditIntAutoDimLine = new EditIntAutoDimLine(doc.ActiveView);
            EditIntAutoDimLine.IntAutoDimLine = iadl;
            // A separate IntAutoDimLine holds the three values as they were when the window
            // opened, next to the iadl instance the window edits.
            EditIntAutoDimLine.OriginalIntAutoDimLine = new IntAutoDimLine();
            EditIntAutoDimLine.OriginalIntAutoDimLine.DimensionLineId = iadl.DimensionLineId;
            EditIntAutoDimLine.OriginalIntAutoDimLine.OffsetLineId = iadl.OffsetLineId;
            EditIntAutoDimLine.OriginalIntAutoDimLine.ExteriorOrientation = iadl.ExteriorOrientation;

            // Preselects the orientation entry whose Value equals the enum's integer. For example,
            // an ExteriorOrientation with value 2 selects the first entry whose Value is 2. If no
            // entry matches, SelExteriorOrientation keeps whatever the window set.
            foreach (EnumModel em in EditIntAutoDimLine.ExteriorOrientations)
            {
                if (em.Value == (int)iadl.ExteriorOrientation)
                {
                    EditIntAutoDimLine.SelExteriorOrientation = em;
                    break;
                }
            }

            // create handler instance and external event
            EditIntAutoDimLineHandler eoHandler = new EditIntAutoDimLineHandler();
            // Revit runs eoHandler when the window raises exEvent.
            ExternalEvent exEvent = ExternalEvent.Create(eoHandler);
            // set the event and put it into the argument
            EditIntAutoDimLine.m_Handler = eoHandler;
            EditIntAutoDimLine.m_ExEvent = exEvent;

            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(EditIntAutoDimLine);
            parentWindow.Owner = uiapp.MainWindowHandle;
            // Show Modeless
            EditIntAutoDimLine.Show();
        }
        
        #region SelIntAutoDimWallOverride

        /// <summary>
        /// Shows dialog for selecting options
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowSelIntAutoDimWallOverrideDialog(UIApplication uiapp, List<IntAutoDimWallOverride> Opts, int ElemCount)
        {
            // Same pattern as ShowSelObjectOptDialog, applied to interior auto-dimension wall
            // overrides.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            // Stored in the SelIntAutoDimWallOverride field, which replaces any earlier reference.
            SelIntAutoDimWallOverride = new SelIntAutoDimWallOverride(doc.ActiveView);
            SelIntAutoDimWallOverride.Opts = new ObservableCollection<IntAutoDimWallOverride>(Opts);
            SelIntAutoDimWallOverride.SelElemCount = ElemCount;
            // create handler instance and external event
            SelIntAutoDimWallOverrideHandler soHandler = new SelIntAutoDimWallOverrideHandler();
            ExternalEvent exEvent = ExternalEvent.Create(soHandler);
            // set the event and put it into the argument
            SelIntAutoDimWallOverride.m_Handler = soHandler;
            SelIntAutoDimWallOverride.m_ExEvent = exEvent;
            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(SelIntAutoDimWallOverride);
            parentWindow.Owner = uiapp.MainWindowHandle;
            // Show Modeless
            SelIntAutoDimWallOverride.Show();
        }

        /// <summary>
        /// Shows dialog for editing Object Options
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowEditIntAutoDimWallOverrideDialog(UIApplication uiapp, IntAutoDimWallOverride IntAutoDimWallOverride)
        {
            // Opens the editing window for a single interior auto-dimension wall override.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            EditIntAutoDimWallOverride = new EditIntAutoDimWallOverride(doc.ActiveView);
            EditIntAutoDimWallOverride.IntAutoDimWallOverride = IntAutoDimWallOverride;
            // The original override is read again from the element through AutoDimTools and serves
            // as the baseline next to the instance being edited.
            EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride = AutoDimTools.GetIntAutoDimWallOverride(IntAutoDimWallOverride.Elem);
            EditIntAutoDimWallOverride.SelElemCount = IntAutoDimWallOverride.Elems.Count;
            // Called after both the edited and the original override have been assigned to the
            // window, and before the window is shown.
            EditIntAutoDimWallOverride.PrepareForEdit(doc);

            // create handler instance and external event
            EditIntAutoDimWallOverrideHandler eoHandler = new EditIntAutoDimWallOverrideHandler();
            ExternalEvent exEvent = ExternalEvent.Create(eoHandler);
            // set the event and put it into the argument
            EditIntAutoDimWallOverride.m_Handler = eoHandler;
            EditIntAutoDimWallOverride.m_ExEvent = exEvent;
            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(EditIntAutoDimWallOverride);
            parentWindow.Owner = uiapp.MainWindowHandle;
            // Show Modeless
            EditIntAutoDimWallOverride.Show();
        }
        #endregion
        

        /// <summary>
        /// Shows dialog for selecting options
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowSelTransOptDialog(UIApplication uiapp, List<TransformOpt> Opts, int ElemCount)
        {
            // Same pattern as ShowSelObjectOptDialog, applied to transform options.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            SelTransformOpt = new SelTransformOpt(doc.ActiveView);
            SelTransformOpt.Opts = new ObservableCollection<TransformOpt>(Opts);
            SelTransformOpt.SelElemCount = ElemCount;
            // create handler instance and external event
            SelTransOptHandler toHandler = new SelTransOptHandler();
            ExternalEvent exEvent = ExternalEvent.Create(toHandler);
            // set the event and put it into the argument
            SelTransformOpt.m_Handler = toHandler;
            SelTransformOpt.m_ExEvent = exEvent;
            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(SelTransformOpt);
            parentWindow.Owner = uiapp.MainWindowHandle;
            // Show Modeless
            SelTransformOpt.Show();
        }

        /// <summary>
        /// Shows dialog for editing Object Options
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowEditTransOptDialog(UIApplication uiapp, TransformOpt EditOpt)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            // This window also receives the document along with the active view.
            EditTransformOpt = new EditTransformOpt(doc.ActiveView, doc);
            EditTransformOpt.EditOpt = EditOpt;
            // The original transform option is read again from EditOpt.Elem as a baseline.
            EditTransformOpt.OriginalOpt = OptionTools.GetTransformOption(doc, EditOpt.Elem);
            // The window needs a selected condition. When EditOpt has at least one condition, the
            // first one is selected.
            if (EditOpt.Conditions != null && EditOpt.Conditions.Count > 0)
            {
                EditTransformOpt.SelCond = EditOpt.Conditions[0];    
            }
            else
            {
                // Shouldn't see this unless there is an error in parsing TransformOpts
                Logger.LogWarning("EditOpt.Conditions is empty or null");
                // Creates the list when it is null, so the Add call below cannot throw.
                if (EditOpt.Conditions == null) EditOpt.Conditions = new();
                // Adds a condition built with an empty string, so that Conditions[0] exists and
                // SelCond is set.
                EditOpt.Conditions.Add(new TransformOptCond(EditOpt, doc, ""));
                EditTransformOpt.SelCond = EditOpt.Conditions[0];
            }
           
            // Elems must not be null here, since its Count is read.
            EditTransformOpt.SelElemCount = EditOpt.Elems.Count;
            // create handler instance and external event
            EditTransOptHandler toHandler = new EditTransOptHandler();
            ExternalEvent exEvent = ExternalEvent.Create(toHandler);
            // set the event and put it into the argument
            EditTransformOpt.EditOpt.m_Handler = toHandler;
            // Unlike the object option window, the handler and event are stored on the edited
            // TransformOpt, not on the window.
            EditTransformOpt.EditOpt.m_ExEvent = exEvent;
            // Pass lspec path to window
            EditTransformOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(EditTransformOpt);
            parentWindow.Owner = uiapp.MainWindowHandle;
            // Show Modeless
            EditTransformOpt.Show();
        }
        
        
        /// <summary>
        /// Opens the copy dialog with the given rules text and selected element count. It is wired
        /// to a SelPropertyOptHandler.
        /// </summary>
        public void ShowCopyDialog(UIApplication uiapp, string Rules, int ElemCount)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            // Stored in the CopyDialog field, which replaces any earlier reference.
            CopyDialog = new CopyDialog(doc.ActiveView, doc);
            CopyDialog.Rules = Rules;
            CopyDialog.SelElemCount = ElemCount;
            // create handler instance and external event
            SelPropertyOptHandler spoHandler = new SelPropertyOptHandler();
            // Revit runs spoHandler when the dialog raises exEvent.
            ExternalEvent exEvent = ExternalEvent.Create(spoHandler);
            // set the event and put it into the argument
            CopyDialog.m_Handler = spoHandler;
            CopyDialog.m_ExEvent = exEvent;
            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(CopyDialog);
            // Same owner setup as the modeless windows. ShowDialog below then blocks this method
            // until the dialog is closed.
            parentWindow.Owner = uiapp.MainWindowHandle;

            // Show Modal
            CopyDialog.ShowDialog();
        }
        
        #region SelLinkedOptDialog

        /// <summary>
        /// Shows dialog for selecting options
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowSelLinkedFileOptDialog(UIApplication uiapp, List<LinkedFileOpt> Opts, int ElemCount)
        {
            // Same pattern as ShowSelObjectOptDialog, applied to linked file options.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            SelLinkedFileOpt = new SelLinkedFileOpt(doc.ActiveView);
            SelLinkedFileOpt.Opts = new ObservableCollection<LinkedFileOpt>(Opts);
            SelLinkedFileOpt.SelElemCount = ElemCount;
            // create handler instance and external event
            SelLinkedFileOptHandler lfoHandler = new SelLinkedFileOptHandler();
            ExternalEvent exEvent = ExternalEvent.Create(lfoHandler);
            // set the event and put it into the argument
            SelLinkedFileOpt.m_Handler = lfoHandler;
            SelLinkedFileOpt.m_ExEvent = exEvent;
            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(SelLinkedFileOpt);
            parentWindow.Owner = uiapp.MainWindowHandle;
            // Show Modeless
            SelLinkedFileOpt.Show();
        }
        /// <summary>
        /// Shows dialog for editing Object Options
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowEditLinkedFileOptDialog(UIApplication uiapp, LinkedFileOpt EditOpt, string RevitLinkedFilePath, ObservableCollection<Models.RevitLinkModel> RevitLinks, string RevitCategoryType)
        {
            // Takes the Revit link path, the list of links and the category type from the caller,
            // and passes them into the editing window.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;

            // PrepareForEdit runs first because the Properties count checked on the next line is
            // read after it.
            EditOpt.PrepareForEdit(doc);
            // When the prepared option has no properties, only an information message is shown. No
            // window is created and the EditLinkedFileOpt field is left unchanged.
            if(EditOpt.Properties.Count < 1) MessageBox.Show("Selected Object(s) have no Properties.", "No Properties", MessageBoxButton.OK, MessageBoxImage.Information);
            else
            {
                // Stored in the EditLinkedFileOpt field, which replaces any earlier reference.
                EditLinkedFileOpt = new EditLinkedFileOpt(doc.ActiveView, doc, RevitLinkedFilePath, RevitCategoryType);
                EditLinkedFileOpt.EditOpt = EditOpt;
                // Requires EditOpt.Conditions to hold at least one entry; an empty list throws
                // ArgumentOutOfRangeException here.
                EditLinkedFileOpt.EditOpt.SelCond = EditOpt.Conditions[0];
                EditLinkedFileOpt.revitLinkedFilePath = RevitLinkedFilePath;
                EditLinkedFileOpt.RevitLinks = RevitLinks;
                // The original linked file option is read again from the element, with false as
                // the third argument.
                EditLinkedFileOpt.OriginalOpt = OptionTools.GetLinkedFileOption(doc, EditOpt.Elem, false);
                // The original goes through the same PrepareForEdit step as the edited option, so
                // both are in the same prepared state inside the window.
                EditLinkedFileOpt.OriginalOpt.PrepareForEdit(doc);

                // create handler instance and external event
                EditLinkedFiledOptHandler lfoHandler = new EditLinkedFiledOptHandler();
                // Revit runs lfoHandler when the window raises exEvent.
                ExternalEvent exEvent = ExternalEvent.Create(lfoHandler);
                // set the event and put it into the argument
                EditLinkedFileOpt.EditOpt.m_Handler = lfoHandler;
                // As in the transform editor, the handler and event are stored on the edited
                // option object.
                EditLinkedFileOpt.EditOpt.m_ExEvent = exEvent;
                // Pass lspec path to window
                EditLinkedFileOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
                System.Windows.Interop.WindowInteropHelper parentWindow =
                    new System.Windows.Interop.WindowInteropHelper(EditLinkedFileOpt);
                parentWindow.Owner = uiapp.MainWindowHandle;
                // Show Modeless
                EditLinkedFileOpt.Show();
            }
        }
        #endregion
        
        #region SelExtOpeningAutoDim

        /// <summary>
        /// Shows dialog for selecting options
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowSelExtOpeningAutoDimDialog(UIApplication uiapp, List<ExtOpeningAutoDim> Opts, int ElemCount)
        {
            // Same pattern as ShowSelObjectOptDialog, but this window is created without the
            // active view.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;

            // Stored in the SelExtOpeningAutoDim field, which replaces any earlier reference.
            SelExtOpeningAutoDim = new SelExtOpeningAutoDim();
            SelExtOpeningAutoDim.Opts = new ObservableCollection<ExtOpeningAutoDim>(Opts);
            SelExtOpeningAutoDim.SelElemCount = ElemCount;
            // create handler instance and external event
            SelExtOpeningAutoDimHandler soHandler = new SelExtOpeningAutoDimHandler();
            ExternalEvent exEvent = ExternalEvent.Create(soHandler);
            // set the event and put it into the argument
            SelExtOpeningAutoDim.m_Handler = soHandler;
            SelExtOpeningAutoDim.m_ExEvent = exEvent;
            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(SelExtOpeningAutoDim);
            parentWindow.Owner = uiapp.MainWindowHandle;
            // Show Modeless
            SelExtOpeningAutoDim.Show();
        }

        /// <summary>
        /// Shows dialog for editing Object Options
        /// </summary>
        /// <param name="uiapp"></param>
        public void ShowEditExtOpeningAutoDimDialog(UIApplication uiapp, ExtOpeningAutoDim EditOpt)
        {
            // Opens the editing window for a single exterior opening auto-dimension option.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;           
            
            // The edited option is prepared against the document before the window reads it.
            EditOpt.PrepareForEdit(doc);

            EditExtOpeningAutoDim = new EditExtOpeningAutoDim();
            EditExtOpeningAutoDim.EditOpt = EditOpt;
            // The original option is read again from EditOpt.Elem through AutoDimTools as a
            // baseline.
            EditExtOpeningAutoDim.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(doc, EditOpt.Elem);
            // The original is prepared the same way as the edited option.
            EditExtOpeningAutoDim.OriginalOpt.PrepareForEdit(doc);

            // Requires at least one condition. Unlike ShowEditTransOptDialog, this method adds no
            // fallback, so a null or empty list throws here.
            EditExtOpeningAutoDim.SelCond = EditOpt.Conditions[0];
            EditExtOpeningAutoDim.SelElemCount = EditOpt.Elems.Count;
            // create handler instance and external event
            EditExtOpeningAutoDimHandler eoHandler = new EditExtOpeningAutoDimHandler();
            ExternalEvent exEvent = ExternalEvent.Create(eoHandler);
            // set the event and put it into the argument
            EditExtOpeningAutoDim.EditOpt.m_Handler = eoHandler;
            // The handler and event are attached to the edited option, as in the other editing
            // windows.
            EditExtOpeningAutoDim.EditOpt.m_ExEvent = exEvent;
            // Pass lspec path to window
            EditExtOpeningAutoDim.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            // Set window owner (http://www.revitapidocs.com/2018/b291034f-4556-f68e-73f2-f15843541094.htm)
            System.Windows.Interop.WindowInteropHelper parentWindow =
                new System.Windows.Interop.WindowInteropHelper(EditExtOpeningAutoDim);
            parentWindow.Owner = uiapp.MainWindowHandle;
            // Show Modeless
            EditExtOpeningAutoDim.Show();
        }
        #endregion
}
