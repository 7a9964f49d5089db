/*
 * Sets up and tears down the add-in's process-wide services and opens its Revit dialogs. AppInit
 * runs when Revit finishes starting. It builds the configuration, names the log file, initialises
 * logging from the license's company and product, and turns on PostHog analytics when the factory
 * provides a service. OnShutdown reverses this: it closes the open scope box dialog, deletes temp
 * job folders unless KeepInTempFolder is set, frees a floating license, unregisters the updater
 * and flushes analytics. Each Show method builds a modeless WPF window, pairs it with a new
 * handler and ExternalEvent, makes Revit's main window its owner and shows it.
 */
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Services;
using GarbeRen.Revit.Views;
using Microsoft.Extensions.Configuration;
using Microsoft.Web.WebView2.Wpf;
using QlmLicenseLib;
using System;
using System.Configuration;
using System.Linq;
using System.IO;
using System.Reflection;
using QLM = GarbeRen.Common.QLM;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using Microsoft.Web.WebView2.Core;
using System.Windows;
using S = System.String;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI.Events;
using System.Runtime.InteropServices;
using GarbeRen.PostHog;
using System.Runtime.CompilerServices;



namespace GarbeRen.Revit
{
    public partial class ExtApp : IExternalApplication
    {
        /// <summary>
        /// Handler for Revit's application-initialized event. The sender is expected to be the
        /// Revit Application; the helper methods below fall back to fixed strings when it is not.
        /// </summary>
        private void AppInit(object sender, ApplicationInitializedEventArgs e)
        {
            // Every step shares one catch. Any failure (missing appsettings.json, license lookup,
            // analytics setup) is reported as a logging error and swallowed, so Revit keeps
            // loading the add-in; a step that fails skips all steps after it.
            try
            {
                // Initialize LogService
                var assembly = Assembly.GetExecutingAssembly();
                // Version.ToString always has at least major.minor, so LastIndexOf finds a dot on
                // the next line.
                var version = assembly.GetName().Version!.ToString();
                version = version.Substring(0, version.LastIndexOf("."));
                // appsettings.json is read from the folder holding this assembly, not from the
                // working directory.
                var directory = Path.GetDirectoryName(assembly.Location);

                // Logs go under the user's local application data, not the add-in folder.
                string? localAppDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                string logDir = Path.Combine(localAppDataFolder!, "GarbeRen", "GarbeRen for Revit", "Logs");

                // CreateDirectory also creates missing parent folders, so the GarbeRen and product
                // folders appear on first run.
                if (!Directory.Exists(logDir))
                    Directory.CreateDirectory(logDir);

                // With optional set to false, Build throws FileNotFoundException when
                // appsettings.json is absent, which lands in the catch below.
                var configuration = new Microsoft.Extensions.Configuration.ConfigurationBuilder()
                    .SetBasePath(directory!)
                    .AddJsonFile("appsettings.json", optional: false, reloadOnChange: true)
                    .Build();

                // Overrides the configured log path in memory before LogService reads the
                // configuration. The name combines add-in version, Revit version name and build,
                // e.g. LSR-2.5.1_<VersionName>_<VersionBuild>.log, so each Revit release writes
                // its own file.
                configuration["Logging:FileLogging:LogFilePath"] = Path.Combine(logDir, $"LSR-{version}_{GetNameOfRevitApp(sender)}_{GetVersionOfRevitApp(sender)}.log");

                // Required as out arguments by GetLicenseInfo; their contents are not read
                // afterwards.
                string errorMsg = "";
                string licenseMsg = "";
                // Reads license details for the stored activation key; only Company and
                // ProductName are taken from the result.
                var licenseInfo = lv.QlmLicenseObject.GetLicenseInfo(string.Empty, lv.ActivationKey, false, out errorMsg, out licenseMsg);

                // Company and product feed both the logging context and the analytics group below.
                var company = licenseInfo.Company;
                var product = licenseInfo.ProductName;
                var userName = GetUserName(sender);
                // Passes the configuration that now holds the computed log file path, so logging
                // must be initialised after the path is written.
                GarbeRen.Logging.LogService.Initialize(configuration, company, product, version, GetNameOfRevitApp(sender), GetVersionOfRevitApp(sender));


                // Initialize Analytics (if enabled)
                var postHogService = PostHogServiceFactory.CreateIfEnabled(configuration);
                // A null service means analytics are disabled or not configured; the add-in then
                // runs without them and only a debug line is logged.
                if (postHogService != null)
                {
                    // The adapter wraps the PostHog service behind the common AnalyticsService, so
                    // the rest of the code calls AnalyticsService without knowing the backend.
                    var analyticsAdapter = new PostHogAnalyticsAdapter(postHogService);
                    // Must come before GroupIdentify and before OnShutdown's IsInitialized check,
                    // which depend on this setup.
                    Common.Helpers.AnalyticsService.Initialize(analyticsAdapter);
                    
                    // Set group for company-level analytics
                    Common.Helpers.AnalyticsService.GroupIdentify("company", company, new Dictionary<string, string>
                    {
                        { "application_name", product },
                        { "application_version", version }
                    });

                    // Logger is used only after LogService.Initialize above has run in the same
                    // try block.
                    Logger.LogDebug("PostHog analytics initialized", new Dictionary<string, string>
                    {
                        { "company", company },
                        { "application", product },
                        { "version", version }
                    });
                }
                else
                {
                    // Passing null gives no extra properties for this entry.
                    Logger.LogDebug("PostHog analytics disabled or not configured", null);
                }
            }
            catch (Exception ex)
            {
                // The text says logging because logging is the first step, but this catch also
                // covers license and analytics failures.
                var errorMessage = $"Error initializing logging: {ex.Message}";
                // A message box is used because the logger may not have been initialised when this
                // fails.
                System.Windows.MessageBox.Show(errorMessage, "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Creates the shared persistence services: the XML state service as a static on
        /// GarbeRenXml, the option set DAO on this instance, and the app settings DAO on
        /// SettingTools. They are created in order, so an exception in one leaves the later ones
        /// unassigned.
        /// </summary>
        private void InitDataAccessLayerServices()
        {
            try
            {
                // Assigned to a static field, so every user of GarbeRenXml shares this one
                // instance.
                GarbeRen.Common.GarbeRenXml.garbeRenXmlStateService = new GarbeRenXmlStateService();
                this.optionSetFileDao = new OptionSetFileDao();
                // SettingTools.GetAppSetting, used in OnShutdown, goes through this DAO.
                SettingTools.appSetting = new AppSettingDao();
            }
            catch (Exception ex)
            {
                // The error is shown and swallowed; startup goes on with whatever services were
                // created before the failure.
                var errorMessage = $"Error initializing data access layer services: {ex.Message}";
                System.Windows.MessageBox.Show(errorMessage, "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// AssemblyResolve handler. Returning null tells the runtime this handler did not resolve
        /// the requested assembly, so normal load failure rules apply.
        /// </summary>
        private Assembly OnResolveAssembly(object sender, ResolveEventArgs args)
        {
            return null;
        }

        /// <summary>
        /// Returns the Revit user name, or an empty string when the sender is not a Revit
        /// Application or the name is null or empty.
        /// </summary>
        private static string GetUserName(object sender)
        {
            string ret = "";
            Autodesk.Revit.ApplicationServices.Application revitApp = sender as Autodesk.Revit.ApplicationServices.Application;
            if (!(revitApp == null))
            {
                if (!string.IsNullOrEmpty(revitApp.Username))
                {
                    ret = revitApp.Username ;
                }
            }
            return ret;
        }

        /// <summary>
        /// Returns Revit's VersionName, or "Revit" when the sender is not a Revit Application; used
        /// in the log file name and logging context.
        /// </summary>
        private static string GetNameOfRevitApp(object sender)
        {
            string ret = "Revit";
            Autodesk.Revit.ApplicationServices.Application revitApp = sender as Autodesk.Revit.ApplicationServices.Application;
            if (!(revitApp == null))
            {
                ret = revitApp.VersionName;
            }
            return ret;
        }

        private static string GetVersionOfRevitApp(object sender)
        {
            string ret = "0.0.0.0";
            Autodesk.Revit.ApplicationServices.Application revitApp = sender as Autodesk.Revit.ApplicationServices.Application;
            if (!(revitApp == null))
            {
                ret = revitApp.VersionBuild;
            }
            return ret;
        }

        /// <summary>
        /// Revit calls this once when the add-in unloads. The steps run in order and nothing is
        /// rethrown from the folder loop or the analytics flush; it returns Succeeded whenever it
        /// reaches the end.
        /// </summary>
        public Result OnShutdown(UIControlledApplication a)
        {
            //Handle the Assembly Lookup to deal with the fact that the Revit Add-in folder may have the outdated GarbeRen Common Client Apis dll which is no longer using Framework Dependencies
            AppDomain currentDomain = AppDomain.CurrentDomain;
            // Delegates compare by target and method, so a new delegate for the same method
            // removes the one added at startup.
            currentDomain.AssemblyResolve -= new ResolveEventHandler(OnResolveAssembly);


            //figure out if Scope Box Edit dialog needs to be forced to close before uninitalizing DynamoDB
            if (EditScopeBoxOpt != null)
            {
                // Only a visible window is closed; a hidden or already closed instance is left
                // alone.
                if (EditScopeBoxOpt.IsVisible)
                {
                    // Closing the scope box editor here comes before the later shutdown steps, as
                    // the comment above requires.
                    EditScopeBoxOpt.Close();
                }
            }


            // Convert.ToBoolean treats a null setting as false, so folders are deleted unless the
            // setting is present and true.
            if (!(Convert.ToBoolean(SettingTools.GetAppSetting("KeepInTempFolder"))))
                        {
                            //try and delete all GarbeRen job folders in the %temp% folder.  Some may not get deleted if they're in use
                            try
                            {

                                // Each folder is attempted separately, so one locked folder does
                                // not stop the others from being deleted.
                                foreach (string jobfolder in TempJobFolders)
                                {
                                    try
                                    {
                                        System.IO.DirectoryInfo di = new DirectoryInfo(jobfolder);
                                        // Recursive delete removes the folder with all its files
                                        // and subfolders.
                                        di.Delete(true);
                                    }
                                    catch (Exception e_1)
                                    {

                                        // A folder that cannot be deleted (for example still in
                                        // use) is only logged as a warning and left in place.
                                        Logger.LogWarning(e_1);
                                       
                                    }
                                }
                            }
                            finally { }
            }

            //free up floating license
            if (QLM.LicenseTools.IsFloating(this.lv)) { QLM.LicenseTools.Deactivate(this.lv); }

            //Clean up Option Table Updater registered on a document
            if (_solTableSizeUpdater != null){UpdaterRegistry.UnregisterUpdater(_solTableSizeUpdater.GetUpdaterId());}

            // Cleanup PostHog analytics
            try
            {
                // Skipped when analytics were never initialised, such as when PostHog is disabled
                // or AppInit failed early.
                if (Common.Helpers.AnalyticsService.IsInitialized)
                {
                    // Blocks until queued analytics events are sent, because the process may end
                    // as soon as this method returns.
                    Common.Helpers.AnalyticsService.FlushAsync().GetAwaiter().GetResult();
                    Logger.LogDebug("PostHog analytics flushed on shutdown");
                }
            }
            catch (Exception ex)
            {
                // A failed flush is logged at debug level only and does not change the shutdown
                // result.
                Logger.LogDebug($"PostHog analytics flush failed on shutdown: {ex.Message}");
            }

            // Reached on every path that does not throw earlier, so Revit sees a successful
            // shutdown.
            return Autodesk.Revit.UI.Result.Succeeded;
        }

        /// <summary>
        /// Opens the modeless solve history window. Requires an open document: ActiveUIDocument is
        /// null otherwise and reading Document throws.
        /// </summary>
        public void ShowSolveHistory(UIApplication uiapp)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // Each call builds a new window; it is not stored on this instance.
            SolveHistory solHistoryDialog = new SolveHistory();

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            SolveHistoryHandler handler = new SolveHistoryHandler();
            // Modeless windows cannot call the Revit API directly, so the window raises this
            // ExternalEvent and Revit runs the handler in a valid API context.
            ExternalEvent exEvent = ExternalEvent.Create(handler);


            //Setup the dialog
            solHistoryDialog.m_Handler = handler;
            // Handler and event are assigned before RefreshAll so the window is fully wired when
            // it loads its data.
            solHistoryDialog.m_ExEvent = exEvent;

            //populate historical events
            solHistoryDialog.RefreshAll();

            //Center the dialog on the screen
            var windowHandleSolveHistory = new System.Windows.Interop.WindowInteropHelper(solHistoryDialog)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Show returns at once; the window stays open alongside Revit, which the Owner set
            // above keeps behind it.
            solHistoryDialog.Show();
        }

        /// <summary>
        /// Opens the Dynomite window with its own handler and ExternalEvent; the document is read
        /// but not passed to the window.
        /// </summary>
        public void ShowDynomite(UIApplication uiapp)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // A new window per call, not kept in a field.
            Views.Dynomite dynomite = new Views.Dynomite();

            //This will create a request for the Revit API, the request is submitted using ExternalEvent.Raise().
            DynomiteHandler handler = new DynomiteHandler();
            // The dialog uses this event to run DynomiteHandler in Revit's API context.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            dynomite.m_Handler = handler;
            // With both assigned, the window can raise the event when the user acts.
            dynomite.m_ExEvent = exEvent;

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(dynomite)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; this method does not wait for the window to close.
            dynomite.Show();
        }

        /// <summary>
        /// Opens the option browser listing every category in the active document's settings,
        /// sorted by name, together with the document's GarbeRen XML.
        /// </summary>
        public void ShowOptionBrowser(UIApplication uiapp)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;


            // Read while Revit's document is at hand; the window keeps this path in lspecFile.
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);


             //Create the Option Browser Dialog.
            OptionBrowser obDialog = new OptionBrowser();
            obDialog.lspecFile = lspecFile;
            // A fresh collection per window, filled below before the window is shown.
            obDialog.Categories = new ObservableCollection<CategoryModel>();

            //Populate the listview with the loaded categories
            foreach (Category tmpCat in doc.Settings.Categories.Cast<Category>().OrderBy(tmpCat => tmpCat.Name))
            {
                // The second argument is passed as true for every category.
                obDialog.Categories.Add(new CategoryModel(tmpCat, true));
            }

            //This will create a request for the Revit API, the request is submitted using ExternalEvent.Raise().
            OptionBrowserHandler handler = new OptionBrowserHandler();
            // A new event per window, so each open browser has its own request channel to Revit.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            obDialog.m_Handler = handler;
            // RefreshAll runs after handler and event are set, so it works on a fully configured
            // window.
            obDialog.m_ExEvent = exEvent;
            // Loads the window's data before it is shown.
            obDialog.RefreshAll();

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(obDialog)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; the categories captured above are a snapshot taken when the window opened.
            obDialog.Show();
        }

        /// <summary>
        /// Opens the batch option browser, passing only the GarbeRen XML of the active document.
        /// </summary>
        public void ShowBatchOptionBrowser(UIApplication uiapp)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;


            // The XML path is the only document data the batch browser receives here.
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);


            //Create the Batch Option Browser dialog.
            BatchOptionBrowser bob = new BatchOptionBrowser();
            // The path must be set before RefreshAll below.
            bob.lspecFile = lspecFile;

            //This will create a request for the Revit API, the request is submitted using ExternalEvent.Raise().
            BatchOptionBrowserHandler handler = new BatchOptionBrowserHandler();
            // Raised by the window to run BatchOptionBrowserHandler in Revit's API context.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            bob.m_Handler = handler;
            // Both links are set before RefreshAll.
            bob.m_ExEvent = exEvent;
            // Fills the window before it is shown.
            bob.RefreshAll();

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(bob)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; returns immediately.
            bob.Show();
        }

        /// <summary>
        /// Opens the selection dialog for object options. The list is copied into an
        /// ObservableCollection, and ElemCount is shown as the selected element count.
        /// </summary>
        public void ShowSelObjectOptDialog(UIApplication uiapp, List<ObjectOpt> Opts, int ElemCount)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // Stored on this instance so other code can reach the open dialog; each call replaces
            // the reference to any earlier dialog without closing it.
            this.SelObjectOpt = new SelObjectOpt(doc.ActiveView);
            // A copy of the list, so later changes to the caller's list do not show in the dialog.
            this.SelObjectOpt.Opts = new ObservableCollection<ObjectOpt>(Opts);
            this.SelObjectOpt.SelElemCount = ElemCount;

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            SelObjectOptHandler handler = new SelObjectOptHandler();
            // The dialog raises this event to reach Revit's API context.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.SelObjectOpt.m_Handler = handler;
            // The window can raise the event once both are assigned.
            this.SelObjectOpt.m_ExEvent = exEvent;

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(SelObjectOpt)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; the dialog stays reachable through this.SelObjectOpt.
            this.SelObjectOpt.Show();
        }

        /// <summary>
        /// Opens the editor for one object option. It holds the option being edited and,
        /// separately, the option read back from its element.
        /// </summary>
        public void ShowEditObjectOptDialog(UIApplication uiapp, ObjectOpt EditOpt)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            //Create the Edit Object Option Dialog
            this.EditObjectOpt = new EditObjectOpt(doc.ActiveView);
            this.EditObjectOpt.EditOpt = EditOpt;
            // Read fresh from the element, so OriginalOpt is a separate object from EditOpt and
            // user edits to EditOpt do not change it.
            this.EditObjectOpt.OriginalOpt = OptionTools.GetObjectOption(EditOpt.Elem);
            // The count comes from the option's own element list, not from a caller argument.
            this.EditObjectOpt.SelElemCount = EditOpt.Elems.Count;

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            EditObjectOptHandler handler = new EditObjectOptHandler();
            // The editor raises this event to run EditObjectOptHandler in Revit's API context.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.EditObjectOpt.m_Handler = handler;
            this.EditObjectOpt.m_ExEvent = exEvent;
            // Set after the handler so every dialog property is in place before Show.
            this.EditObjectOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(EditObjectOpt)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; returns before the user finishes editing.
            this.EditObjectOpt.Show();
        }

        /// <summary>
        /// Opens the editor for one interior auto-dimension line. It snapshots the line's ids and
        /// exterior orientation and preselects the matching orientation entry.
        /// </summary>
        public void ShowEditIntAutoDimLineDialog(UIApplication uiapp, IntAutoDimLine iadl)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;
            // Read here but not passed to this dialog.
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);


            // Stored on this instance, replacing any earlier editor reference.
            this.EditIntAutoDimLine = new EditIntAutoDimLine(doc.ActiveView);
            // The dialog edits the caller's object directly.
            this.EditIntAutoDimLine.IntAutoDimLine = iadl;

            // A manual copy of three fields made before editing starts, so the original values
            // survive changes to iadl.
            this.EditIntAutoDimLine.OriginalIntAutoDimLine = new IntAutoDimLine();
            this.EditIntAutoDimLine.OriginalIntAutoDimLine.DimensionLineId = iadl.DimensionLineId;
            this.EditIntAutoDimLine.OriginalIntAutoDimLine.OffsetLineId = iadl.OffsetLineId;
            // The enum value is copied by value.
            this.EditIntAutoDimLine.OriginalIntAutoDimLine.ExteriorOrientation = iadl.ExteriorOrientation;



            // Picks the entry whose Value equals the enum's integer, e.g. an orientation stored as
            // 2 selects the entry with Value 2. If none matches, SelExteriorOrientation keeps
            // whatever the dialog set.
            foreach (EnumModel tmpPropType in this.EditIntAutoDimLine.ExteriorOrientations)
            {
                if (tmpPropType.Value == (int)iadl.ExteriorOrientation)
                {
                    this.EditIntAutoDimLine.SelExteriorOrientation = tmpPropType;
                    // Stops at the first match; later entries with the same value are ignored.
                    break;
                }
            }


            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            EditIntAutoDimLineHandler handler = new EditIntAutoDimLineHandler();
            // The editor raises this event to apply changes in Revit's API context.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.EditIntAutoDimLine.m_Handler = handler;
            // Wiring is complete once both are assigned.
            this.EditIntAutoDimLine.m_ExEvent = exEvent;


            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(this.EditIntAutoDimLine)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; this method does not wait for the window to close.
            this.EditIntAutoDimLine.Show();
        }

        /// <summary>
        /// Opens the selection dialog for interior auto-dimension wall overrides, showing a copy of
        /// the given overrides and the selected element count.
        /// </summary>
        public void ShowSelIntAutoDimWallOverrideDialog(UIApplication uiapp, List<IntAutoDimWallOverride> Opts, int ElemCount)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // Kept in a field, replacing any earlier dialog reference.
            this.SelIntAutoDimWallOverride = new SelIntAutoDimWallOverride(doc.ActiveView);
            // Copying the list keeps the caller's list separate from the dialog's collection.
            this.SelIntAutoDimWallOverride.Opts = new ObservableCollection<IntAutoDimWallOverride>(Opts);
            this.SelIntAutoDimWallOverride.SelElemCount = ElemCount;

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            SelIntAutoDimWallOverrideHandler handler = new SelIntAutoDimWallOverrideHandler();
            // Used by the dialog to reach Revit's API context.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.SelIntAutoDimWallOverride.m_Handler = handler;
            // The window can raise the event once both are assigned.
            this.SelIntAutoDimWallOverride.m_ExEvent = exEvent;

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(SelIntAutoDimWallOverride)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; reachable through this.SelIntAutoDimWallOverride while open.
            this.SelIntAutoDimWallOverride.Show();
        }

        /// <summary>
        /// Opens the editor for one wall override. It keeps the stored override read from the
        /// element and prepares the dialog for the document before showing it.
        /// </summary>
        public void ShowEditIntAutoDimWallOverrideDialog(UIApplication uiapp, IntAutoDimWallOverride IntAutoDimWallOverride)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // Read here but not passed to this dialog.
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            //Create the Edit Interior Auto Dim Wall Override Dialog
            this.EditIntAutoDimWallOverride = new EditIntAutoDimWallOverride(doc.ActiveView);
            this.EditIntAutoDimWallOverride.IntAutoDimWallOverride = IntAutoDimWallOverride;
            // Read again from the element so the dialog keeps the stored state apart from the
            // object being edited.
            this.EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride = AutoDimTools.GetIntAutoDimWallOverride(IntAutoDimWallOverride.Elem); 
            // The count comes from the override's element list.
            this.EditIntAutoDimWallOverride.SelElemCount = IntAutoDimWallOverride.Elems.Count;


            // Runs after the override, original and count are assigned, so preparation sees the
            // complete state.
            this.EditIntAutoDimWallOverride.PrepareForEdit(doc);

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            EditIntAutoDimWallOverrideHandler handler = new EditIntAutoDimWallOverrideHandler();
            // The editor raises this event to apply changes through Revit.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.EditIntAutoDimWallOverride.m_Handler = handler;
            // Wiring is complete once both are assigned.
            this.EditIntAutoDimWallOverride.m_ExEvent = exEvent;

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(EditIntAutoDimWallOverride)
            {
                Owner = uiapp.MainWindowHandle
            };
          
            // Modeless; returns immediately.
            this.EditIntAutoDimWallOverride.Show();
        }

        /// <summary>
        /// Opens the selection dialog for transform options, showing a copy of the given options
        /// and the selected element count.
        /// </summary>
        public void ShowSelTransOptDialog(UIApplication uiapp, List<TransformOpt> Opts, int ElemCount)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // Kept in a field, replacing any earlier dialog reference.
            this.SelTransformOpt = new SelTransformOpt(doc.ActiveView);
            // A copy of the caller's list.
            this.SelTransformOpt.Opts = new ObservableCollection<TransformOpt>(Opts);
            this.SelTransformOpt.SelElemCount = ElemCount;

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            SelTransOptHandler handler = new SelTransOptHandler();
            // Used by the dialog to reach Revit's API context.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.SelTransformOpt.m_Handler = handler;
            // The window can raise the event once both are assigned.
            this.SelTransformOpt.m_ExEvent = exEvent;

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(SelTransformOpt)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; reachable through this.SelTransformOpt.
            this.SelTransformOpt.Show();
        }

        /// <summary>
        /// Opens the transform option editor. It makes sure the option has at least one condition
        /// to select, and attaches the handler and event to the option rather than the window.
        /// </summary>
        public void ShowEditTransOptDialog(UIApplication uiapp, TransformOpt EditOpt)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            //Create the Edit Transform Option Dialog
            this.EditTransformOpt = new EditTransformOpt(doc.ActiveView, doc);
            this.EditTransformOpt.EditOpt = EditOpt;
            // The stored option read from the element, kept apart from EditOpt.
            this.EditTransformOpt.OriginalOpt = OptionTools.GetTransformOption(doc, EditOpt.Elem);
            // The first condition becomes the selected one when any exist.
            if (EditOpt.Conditions != null && EditOpt.Conditions.Count > 0)
            {
                this.EditTransformOpt.SelCond = EditOpt.Conditions[0];
            }
            else
            {
                Logger.LogWarning("EditOpt.Conditions is empty or null");
                // With no conditions the list is created if null and given one new condition with
                // an empty string, so SelCond can still point at Conditions[0]. For example, a
                // null list ends up with exactly one new condition selected.
                if (EditOpt.Conditions == null) EditOpt.Conditions = new();
                // This change is made on the caller's EditOpt object.
                EditOpt.Conditions.Add(new TransformOptCond(EditOpt, doc, ""));
                this.EditTransformOpt.SelCond = EditOpt.Conditions[0]; 
            }


            // The count comes from the option's element list.
            this.EditTransformOpt.SelElemCount = EditOpt.Elems.Count;

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            EditTransOptHandler handler = new EditTransOptHandler();
            // A new event per editor, used to apply changes through Revit.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.EditTransformOpt.EditOpt.m_Handler = handler;
            // Handler and event are set on EditOpt, not the window, so code working from the
            // option raises the event.
            this.EditTransformOpt.EditOpt.m_ExEvent = exEvent;
            // Set before Show so the editor has the document's GarbeRen XML.
            this.EditTransformOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(EditTransformOpt)
            {
                Owner = uiapp.MainWindowHandle
            };
         
            // Modeless; returns while editing continues.
            this.EditTransformOpt.Show();
        }

        /// <summary>
        /// Opens the copy dialog with the given rules text and selected element count. Unlike the
        /// other dialogs here it is modal.
        /// </summary>
        public void ShowCopyDialog(UIApplication uiapp, string Rules, int ElemCount)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // Stored on this instance, replacing any earlier reference.
            this.CopyDialog = new CopyDialog(doc.ActiveView, doc);
            this.CopyDialog.Rules = Rules;
            this.CopyDialog.SelElemCount = ElemCount;

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            SelPropertyOptHandler handler = new SelPropertyOptHandler();
            // This dialog is paired with SelPropertyOptHandler.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.CopyDialog.m_Handler = handler;
            // The dialog can raise the event once both are assigned.
            this.CopyDialog.m_ExEvent = exEvent;

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(CopyDialog)
            {
                Owner = uiapp.MainWindowHandle
            };

            // ShowDialog blocks until the dialog closes, so this method returns only after the
            // user finishes.
            this.CopyDialog.ShowDialog();
        }

        /// <summary>
        /// Opens the selection dialog for linked file options, showing a copy of the given options
        /// and the selected element count.
        /// </summary>
        public void ShowSelLinkedFileOptDialog(UIApplication uiapp, List<LinkedFileOpt> Opts, int ElemCount)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // Kept in a field, replacing any earlier dialog reference.
            this.SelLinkedFileOpt = new SelLinkedFileOpt(doc.ActiveView);
            // A copy of the caller's list.
            this.SelLinkedFileOpt.Opts = new ObservableCollection<LinkedFileOpt>(Opts);
            this.SelLinkedFileOpt.SelElemCount = ElemCount;

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            SelLinkedFileOptHandler handler = new SelLinkedFileOptHandler();
            // Used by the dialog to reach Revit's API context.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.SelLinkedFileOpt.m_Handler = handler;
            // The window can raise the event once both are assigned.
            this.SelLinkedFileOpt.m_ExEvent = exEvent;

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(SelLinkedFileOpt)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; reachable through this.SelLinkedFileOpt.
            this.SelLinkedFileOpt.Show();
        }

        /// <summary>
        /// Opens the linked file option editor. It stops with an information message when the
        /// option has no properties after preparation, and otherwise builds the editor with the
        /// linked file path, the links and the category type.
        /// </summary>
        public void ShowEditLinkedFileOptDialog(UIApplication uiapp, LinkedFileOpt EditOpt, string RevitLinkedFilePath, ObservableCollection<RevitLinkModel> RevitLinks, string RevitCategoryType)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // Must run before the Properties count check, which depends on what preparation loads.
            EditOpt.PrepareForEdit(doc);
            // Zero properties means there is nothing to edit, so no dialog is created.
            if (EditOpt.Properties.Count < 1)
            {
                MessageBox.Show("Selected Object(s) have no Properties.", "No Properties", System.Windows.MessageBoxButton.OK, MessageBoxImage.Information);
                // Returns before any field is replaced, so an earlier EditLinkedFileOpt reference
                // is kept.
                return;
            }



            //Create the Edit Linked File Option Dialog
            this.EditLinkedFileOpt = new EditLinkedFileOpt(doc.ActiveView, doc, RevitLinkedFilePath, RevitCategoryType);
            this.EditLinkedFileOpt.EditOpt = EditOpt;
            // Expects at least one condition; an empty list throws here.
            this.EditLinkedFileOpt.EditOpt.SelCond = EditOpt.Conditions[0];
            // The path is given to the constructor and also stored in this field.
            this.EditLinkedFileOpt.revitLinkedFilePath = RevitLinkedFilePath;
            this.EditLinkedFileOpt.RevitLinks = RevitLinks;

            // The stored option read from the element is prepared the same way as EditOpt, so both
            // hold comparable state.
            this.EditLinkedFileOpt.OriginalOpt = OptionTools.GetLinkedFileOption(doc, EditOpt.Elem, false);
            this.EditLinkedFileOpt.OriginalOpt.PrepareForEdit(doc);
        
            

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            EditLinkedFiledOptHandler handler = new EditLinkedFiledOptHandler();
            // Raised to apply the edit through Revit's API.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.EditLinkedFileOpt.EditOpt.m_Handler = handler;
            // Set on EditOpt, not the window, as in the transform editor.
            this.EditLinkedFileOpt.EditOpt.m_ExEvent = exEvent;
            // Set before Show.
            this.EditLinkedFileOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(EditLinkedFileOpt)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; returns immediately.
            this.EditLinkedFileOpt.Show();
        }

        /// <summary>
        /// Opens the selection dialog for exterior opening auto-dimensions, showing a copy of the
        /// given items and the selected element count. The document is read but not passed to this
        /// dialog.
        /// </summary>
        public void ShowSelExtOpeningAutoDimDialog(UIApplication uiapp, List<ExtOpeningAutoDim> Opts, int ElemCount)
        {
            //this dialog currently has no input and is just informational.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // Unlike the other selection dialogs, this one gets no view from its constructor.
            this.SelExtOpeningAutoDim = new SelExtOpeningAutoDim();
            // A copy of the caller's list.
            this.SelExtOpeningAutoDim.Opts = new ObservableCollection<ExtOpeningAutoDim>(Opts);
            this.SelExtOpeningAutoDim.SelElemCount = ElemCount;

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            SelExtOpeningAutoDimHandler handler = new SelExtOpeningAutoDimHandler();
            // Used by the dialog to reach Revit's API context.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.SelExtOpeningAutoDim.m_Handler = handler;
            // The window can raise the event once both are assigned.
            this.SelExtOpeningAutoDim.m_ExEvent = exEvent;

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(SelExtOpeningAutoDim)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; reachable through this.SelExtOpeningAutoDim.
            this.SelExtOpeningAutoDim.Show();
        }

        /// <summary>
        /// Opens the exterior opening auto-dimension editor. Both the option and the stored version
        /// read from its element are prepared for the document, and the first condition is
        /// selected.
        /// </summary>
        public void ShowEditExtOpeningAutoDimDialog(UIApplication uiapp, ExtOpeningAutoDim EditOpt)
        {
            //this dialog currently configured from  GarbeRen.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            // Prepares the option before it is handed to the editor.
            EditOpt.PrepareForEdit(doc);

            //Create the Edit Exterior Opening Auto Dim Dialog
            this.EditExtOpeningAutoDim = new EditExtOpeningAutoDim();
            this.EditExtOpeningAutoDim.EditOpt = EditOpt;

            // The stored state read from the element, prepared the same way below.
            this.EditExtOpeningAutoDim.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(doc,EditOpt.Elem);
            this.EditExtOpeningAutoDim.OriginalOpt.PrepareForEdit(doc);

            // Expects at least one condition; an empty list throws here.
            this.EditExtOpeningAutoDim.SelCond = EditOpt.Conditions[0];
            // The count comes from the option's element list.
            this.EditExtOpeningAutoDim.SelElemCount = EditOpt.Elems.Count;
            

            //This will create a request for the Revit API,the request is submitted using ExternalEvent.Raise().
            EditExtOpeningAutoDimHandler handler = new EditExtOpeningAutoDimHandler();
            // Raised to apply the edit through Revit.
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            //Setup the dialog
            this.EditExtOpeningAutoDim.EditOpt.m_Handler = handler;
            // Handler and event are set on EditOpt, not the window.
            this.EditExtOpeningAutoDim.EditOpt.m_ExEvent = exEvent;
            // Set before Show.
            this.EditExtOpeningAutoDim.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            //Center the dialog on the screen
            var windowHandleOptionBrowser = new System.Windows.Interop.WindowInteropHelper(EditExtOpeningAutoDim)
            {
                Owner = uiapp.MainWindowHandle
            };

            // Modeless; returns while the editor stays open.
            this.EditExtOpeningAutoDim.Show();
        }
    }
}
