/*
 * Starts the add-in inside Revit. It registers code-page encodings and an assembly resolver,
 * validates the licence through the QLM library and reads one feature flag from it, hooks
 * application and document events, sets up data services and dockable panes, builds the add-in's
 * ribbon tab with its panels, pulldowns, stacks and slide-outs, and finally registers one updater.
 * Licence results computed early steer later ribbon choices: RdoConverterLicensed decides whether
 * the converter button is stacked, a server licence adds a Remote panel, and the licence object is
 * asked again for the newest release. Buttons name their command classes, and usually an
 * availability class, as strings resolved from this same DLL, so a renamed class breaks its button
 * at run time and not when compiling. Everything runs in one method in a fixed order, so an
 * exception outside its two try blocks stops every step after it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Media;
using QlmLicenseLib;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    public partial class ExtApp : IExternalApplication
    {
        /// <summary>
        /// Runs once when Revit loads the add-in. The order matters: encodings and assembly
        /// resolution come first, then licensing, event hooks and data services, then the ribbon,
        /// and last the updater. If any ribbon call throws before the final return, Revit gets no
        /// Result.Succeeded from this method.
        /// </summary>
        public Result OnStartup(UIControlledApplication uiApp)
        {
            // Register all code pages so Revit parameter/text encoding works (avoids NotSupportedException: No data is available for encoding 1252)
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);

            // Add our handler for assembly resolution before doing anything else.
            //   This allows components from the GarbeRen folders when they are not included in the add-in manifest.
            {
                // This runs before any GarbeRen type outside this assembly is touched. Otherwise
                // the first reference to a dependency that isn't listed in the manifest could fail
                // to load before OnResolveAssembly is attached.
                AppDomain currentDomain = AppDomain.CurrentDomain;
                // The handler is attached to the whole AppDomain for the life of the Revit
                // process. It is therefore also consulted for assemblies that other add-ins fail
                // to load, and only a null return lets the runtime carry on to other handlers or
                // report the failure.
                currentDomain.AssemblyResolve += OnResolveAssembly;
            }

            // Store this added-ins info for later use (e.g. in externalEvents).
            thisApp = this;

            // Make sure our version of the ImageBehavior class is loaded for GarbeRen sheet animation support on PreviewSolveSheetsDialog.
            // Additional plugins may also reference the WpfAnimatedGif library assembly, but a different version of that library.
            // To ensure our dialog's animation gif will work we need to keep our assembly loaded and available.
            var bootstrap = WpfAnimatedGif.ImageBehavior.AutoStartProperty;

            // The settings file is looked for next to this add-in's DLL, not in Revit's working
            // directory. That keeps it correct however Revit was launched.
            Assembly myAsm = Assembly.GetExecutingAssembly();
            // Location is the full path of this DLL on disk. GetDirectoryName strips the file name
            // and leaves the folder that holds the add-in.
            var startupDirectory = Path.GetDirectoryName(myAsm.Location);
            // Path.Combine joins that folder with the settings file name. If QlmSettingsFileName
            // were an absolute path, Combine would return it unchanged and the folder would be
            // ignored.
            QlmSettingsFilePath = Path.Combine(startupDirectory, QlmSettingsFileName);

            // Validate our product here when Revit initially launches.
            lv = new GarbeRen.Common.QLM.LicenseValidator(QlmSettingsFilePath);
            // QlmValid decides whether the feature check below runs at all. An invalid licence
            // leaves RdoConverterLicensed at whatever value it already had.
            QlmValid = GarbeRen.Common.QLM.LicenseTools.IsValid(lv, QlmSettingsFilePath, uiApp.MainWindowHandle, true);

            // Determine RDO Converter license feature - bit 2 of Features string
            if (QlmValid)
            {
                // Any failure reading the features turns the converter off rather than stopping
                // startup.
                try
                {
                    // When debugging any license feature is allowed.
                    if (System.Diagnostics.Debugger.IsAttached)
                        RdoConverterLicensed = true;
                    else
                    {
                        // With no server licence info, or an empty Features string,
                        // RdoConverterLicensed keeps its current value.
                        var licenseInfo = lv.ServerLicenseInfo;
                        if (licenseInfo != null && !string.IsNullOrEmpty(licenseInfo.Features))
                        {
                            // Feature flags come back as an array indexed from zero, so index 2 is
                            // the third flag. For example, features giving [1,0,1] enable the
                            // converter, while [1,1] (length 2) does not.
                            int[] featureArray = lv.QlmLicenseObject.ConvertFeaturesToArray(licenseInfo.Features);
                            // The length test guards the index, so a short feature list means "not
                            // licensed" instead of an IndexOutOfRangeException.
                            RdoConverterLicensed = featureArray.Length > 2 && featureArray[2] == 1;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The converter stays off on any error, so its button is never added below.
                    RdoConverterLicensed = false;
                }
            }

            // subscribe to dialogBoxShowing event
            uiApp.DialogBoxShowing += new System.EventHandler<DialogBoxShowingEventArgs>(DialogBoxShowing);
            // These handlers are attached once for the whole Revit session and never detached
            // here. They fire for every document, not just GarbeRen projects.
            uiApp.ViewActivated += new EventHandler<ViewActivatedEventArgs>(ViewActivated);

            // FailuresProcessing is raised during transaction commits. CheckWarnings therefore
            // runs inside other commands' transactions, including ones from other add-ins.
            uiApp.ControlledApplication.FailuresProcessing += new EventHandler<Autodesk.Revit.DB.Events.FailuresProcessingEventArgs>(CheckWarnings);

            // Revit raises separate events for Save and Save As, so DocSaved and DocSavedAs are
            // hooked separately. Logic that must follow every save has to be reached from both
            // handlers.
            uiApp.ControlledApplication.DocumentSaved += new EventHandler<DocumentSavedEventArgs>(DocSaved);
            uiApp.ControlledApplication.DocumentSavedAs += new EventHandler<DocumentSavedAsEventArgs>(DocSavedAs);

            // DocumentClosed arrives after the document is gone, and its arguments carry only the
            // document id. Work that needs the Document object itself must run in DocClosing,
            // which is hooked below.
            uiApp.ControlledApplication.DocumentClosed += new EventHandler<DocumentClosedEventArgs>(DocClosed);
            // DocumentOpened is raised when an existing file is opened, not when a new project is
            // created from a template. DocOpened therefore does not see documents started with
            // New.
            uiApp.ControlledApplication.DocumentOpened += new EventHandler<DocumentOpenedEventArgs>(DocOpened);

            // This event is raised whenever any dockable pane is shown or hidden, including panes
            // from other add-ins. DockPaneVisChange receives the pane id and the new visibility in
            // its arguments, and has to tell the panes apart itself.
            uiApp.DockableFrameVisibilityChanged += DockPaneVisChange;

            // Closing and saving events are raised synchronously on Revit's main thread during the
            // user's operation. Time spent in DocClosing or OnDocumentSaving therefore directly
            // delays the close or save.
            uiApp.ControlledApplication.DocumentClosing += new EventHandler<DocumentClosingEventArgs>(DocClosing);
            // Only the plain save is hooked before it happens. A Save As raises DocumentSavingAs,
            // which has no handler here, so OnDocumentSaving does not run for it.
            uiApp.ControlledApplication.DocumentSaving += OnDocumentSaving;


            // ApplicationInitialized fires after OnStartup has returned. Work that needs a fully
            // started Revit belongs in AppInit, not here.
            uiApp.ControlledApplication.ApplicationInitialized += new EventHandler<ApplicationInitializedEventArgs>(AppInit);

            // Initialize GarbeRen's interface to core top-level services so GarbeRen data access layer code can be separated from Revit top-level controller tasks.
            InitDataAccessLayerServices();

            // Add our dockable panels.
            RegisterGarbeRenPanels(uiApp);

            // This is the full path of this DLL. Every PushButtonData below uses it as the
            // assembly path, so each command class name must exist in this same assembly.
            string assemblyName = Assembly.GetExecutingAssembly().Location;

            // The parent folder worked out here is not used further in this method.
            var fileInfo = new FileInfo(assemblyName);

            var directoryInfo = fileInfo.Directory;

            var dirInfoParentPath = Directory.GetParent(directoryInfo.FullName);



            // One help object is shared by every button. F1 on any GarbeRen tool opens the same
            // help URL.
            ContextualHelp contextHelp = new ContextualHelp(ContextualHelpType.Url, @"https://help.lorvira.com/garberen/");


            // Create a custom ribbon tab
            uiApp.CreateRibbonTab( "GarbeRen" );

            // Add a new ribbon panel
            RibbonPanel GarbeRenPanel = uiApp.CreateRibbonPanel( "GarbeRen", "GarbeRen" );

            // Create a push button to trigger a command add it to the ribbon panel.
            PulldownButtonData buttondata01 = new PulldownButtonData( "Resources", assemblyName );
            buttondata01.Image = GetEmbeddedImage( "GarbeRen.Revit.SST-16.png" );
            buttondata01.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.SST-32.png" );

            buttondata01.ToolTip = "Assigns property option conditions to selected objects.";
            buttondata01.SetContextualHelp( contextHelp );


            // Item names must be unique within their container. That is why the pulldown and the
            // push buttons inside it can share names such as "Property Option" but two items
            // directly on the same panel cannot.
            PulldownButtonData btnResourcesMenu = new PulldownButtonData( "Resources", "Resources" );
            // The cast is left unchecked. A failed AddItem would show up as a
            // NullReferenceException on the next line.
            PulldownButton btnResources = GarbeRenPanel.AddItem( btnResourcesMenu ) as PulldownButton;
            // The tooltip and image go on the live PulldownButton returned by AddItem, because
            // btnResourcesMenu was added without them. Only LargeImage is set, since the pulldown
            // sits directly on the panel as a large button.
            btnResources.ToolTip = "Opens the resources tab for information about GarbeRen and other Galtenix EldaRia products";
            btnResources.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.SST-32.png" );

            // The four arguments are the internal name (unique within this pulldown), the caption,
            // the path of the DLL to load, and the full name of the class Revit creates and runs
            // on a click. That class must implement IExternalCommand in this assembly, or the
            // click fails.
            PushButtonData manageLicense = new PushButtonData( "ManageLicense", "Manage License...", assemblyName, "GarbeRen.Revit.Commands.AboutGarbeRen" );
            // Every Resources entry uses the same availability class, so they are all enabled or
            // disabled together.
            manageLicense.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            // AddPushButton returns the created PushButton, and the icon is set on that returned
            // button. The entries in this pulldown set only LargeImage and give it the
            // sixteen-pixel file.
            var trnMl = btnResources.AddPushButton( manageLicense );
            trnMl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Manage License_16.png" );

            PushButtonData emailSupportBtn = new PushButtonData( "EmailSupport", "Email Support", assemblyName, "GarbeRen.Revit.Commands.EmailGarbeRen" );
            emailSupportBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnEs = btnResources.AddPushButton( emailSupportBtn );
            trnEs.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Email Support_16.png" );

            // The separator is drawn at the current end of the list. Manage License and Email
            // Support, added above it, form the first group of the Resources menu.
            btnResources.AddSeparator();

            // Release Notes opens the second group. That group runs through Marketplace, six
            // entries in the order they are added.
            PushButtonData releaseNotesBtn = new PushButtonData( "ReleaseNotes", "Release Notes", assemblyName, "GarbeRen.Revit.Commands.ReleaseNotesGarbeRen" );
            releaseNotesBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnRn = btnResources.AddPushButton( releaseNotesBtn );
            trnRn.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Release Notes_16.png" );

            PushButtonData downloadBtn = new PushButtonData( "Downloads", "Downloads", assemblyName, "GarbeRen.Revit.Commands.DownloadsGarbeRen" );
            downloadBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnDl = btnResources.AddPushButton( downloadBtn );
            trnDl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Downloads_16.png" );

            PushButtonData videosBtn = new PushButtonData( "Videos", "Videos", assemblyName, "GarbeRen.Revit.Commands.VideosGarbeRen" );
            videosBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnV12l = btnResources.AddPushButton( videosBtn );
            trnV12l.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Videos_16.png" );

            PushButtonData trainingBtn = new PushButtonData( "Training", "Training", assemblyName, "GarbeRen.Revit.Commands.TrainingGarbeRen" );
            trainingBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnTl = btnResources.AddPushButton( trainingBtn );
            trnTl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Training_16.png" );

            PushButtonData documentationBtn = new PushButtonData( "Documentation", "Documentation", assemblyName, "GarbeRen.Revit.Commands.DocumentationGarbeRen" );
            documentationBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnDocl = btnResources.AddPushButton( documentationBtn );
            trnDocl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Documentation_16.png" );

            PushButtonData marketplaceBtn = new PushButtonData( "Marketplace", "Marketplace", assemblyName, "GarbeRen.Revit.Commands.MarketPlaceGarbeRen" );
            marketplaceBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnMpCl = btnResources.AddPushButton( marketplaceBtn );
            trnMpCl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Marketplace_16.png" );

            // This separator closes the six-entry group. The five product-link entries that follow
            // form the third group.
            btnResources.AddSeparator();

            // The five product-link entries all reuse the same SST-16 icon file. Only their
            // captions and command classes tell them apart in the menu.
            PushButtonData btnBuilderSoftware = new PushButtonData( "BuilderSoftware", "Builder Software", assemblyName, "GarbeRen.Revit.Commands.BuildersSoftwareGarbeRen" );
            btnBuilderSoftware.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnBbsl = btnResources.AddPushButton( btnBuilderSoftware );
            trnBbsl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.SST-16.png" );

            PushButtonData btnLandscapeSoftware = new PushButtonData( "OutdoorLivingSoftware", "Outdoor Living Software", assemblyName, "GarbeRen.Revit.Commands.OutdoorLivingSoftwareGarbeRen" );
            btnLandscapeSoftware.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnOlsl = btnResources.AddPushButton( btnLandscapeSoftware );
            trnOlsl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.SST-16.png" );

            PushButtonData btnComponentManufacturerSoftware = new PushButtonData( "ComponentManufacturerSoftware", "Component Manufacturer Software", assemblyName, "GarbeRen.Revit.Commands.ComponentManufacturerSoftwareGarbeRen" );
            btnComponentManufacturerSoftware.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnCmsl = btnResources.AddPushButton( btnComponentManufacturerSoftware );
            trnCmsl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.SST-16.png" );

            PushButtonData btnLBMSoftware = new PushButtonData( "LBMSoftware", "LBM Software", assemblyName, "GarbeRen.Revit.Commands.LBMSoftwareGarbeRen" );
            btnLBMSoftware.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnLbmsl = btnResources.AddPushButton( btnLBMSoftware );
            trnLbmsl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.SST-16.png" );

            PushButtonData btnSpecificationSoftware = new PushButtonData( "SpecificationSoftware", "Specification Software", assemblyName, "GarbeRen.Revit.Commands.SpecificationSoftwareGarbeRen" );
            btnSpecificationSoftware.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnSsl = btnResources.AddPushButton( btnSpecificationSoftware );
            trnSsl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.SST-16.png" );

            // The last separator sets Upgrade Projects apart as the final entry of the Resources
            // menu, after three separated groups.
            btnResources.AddSeparator();

            PushButtonData btnUpgradeProject = new PushButtonData( "UpgradeProjects", "Upgrade Projects", assemblyName, "GarbeRen.Revit.Commands.UpgradeProjects" );
            btnUpgradeProject.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var trnUp = btnResources.AddPushButton( btnUpgradeProject );
            trnUp.LargeImage = GetEmbeddedImage("GarbeRen.Revit.GarbeRen_16.png");

            // The "\r\n" splits the caption over two lines on the large button.
            PulldownButtonData btnCloudModel = new PulldownButtonData( "Cloud Model Group", "Cloud \r\nModel" );
            // AddItem returns a general RibbonItem. The as-cast gives the PulldownButton whose
            // AddPushButton is needed for the four cloud entries added further down.
            PulldownButton btnCloudModelBtn = GarbeRenPanel.AddItem( btnCloudModel ) as PulldownButton;
            btnCloudModelBtn.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.clouds-32.png" );
            btnCloudModelBtn.SetContextualHelp( contextHelp );
            btnCloudModelBtn.ToolTip = "Access cloud mode features and settings.";

            // The four cloud data objects are only built here. They reach the ribbon when they are
            // added to the Cloud Model pulldown after all four are configured.
            PushButtonData btnCloudModelSettings = new PushButtonData( "Cloud Model Settings", "Settings", assemblyName, "GarbeRen.Revit.Commands.EditCloudModelSettings" );
            // The Settings entry uses its own availability class. The other three cloud entries
            // share the upload one, so upload and the XML transfers are enabled together.
            btnCloudModelSettings.AvailabilityClassName = "GarbeRen.Revit.Commands.CloudModelSettingsAvailability";
            // As with the other pulldown entries in this method, the sixteen-pixel icon is given
            // as LargeImage.
            btnCloudModelSettings.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.clouds-16.png" );
            btnCloudModelSettings.ToolTip = "Opens the cloud model settings dialog.";
            btnCloudModelSettings.SetContextualHelp( contextHelp );

            PushButtonData btnCloudModelUpload = new PushButtonData( "Cloud Upload", "Upload", assemblyName, "GarbeRen.Revit.Commands.UploadCloudModel" );
            btnCloudModelUpload.AvailabilityClassName = "GarbeRen.Revit.Commands.CloudModelUploadAvailability";
            btnCloudModelUpload.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.clouds-16.png" );
            btnCloudModelUpload.ToolTip = "Click this button to initiate the upload process.";
            btnCloudModelUpload.SetContextualHelp( contextHelp );

            // Download XML reuses the Downloads icon from the Resources menu. Its command class is
            // DownloadXmlFiles, which differs from the caption.
            PushButtonData btnCloudDownloadFile = new PushButtonData( "Download File", "Download XML", assemblyName, "GarbeRen.Revit.Commands.DownloadXmlFiles" );
            btnCloudDownloadFile.AvailabilityClassName = "GarbeRen.Revit.Commands.CloudModelUploadAvailability";
            btnCloudDownloadFile.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Downloads_16.png" );
            btnCloudDownloadFile.ToolTip = "Click this button to download the files selected in the File Transfer Selection of the Autodesk Docs tab in the GarbeRen settings.";
            btnCloudDownloadFile.SetContextualHelp( contextHelp );

            PushButtonData btnCloudUploadFile = new PushButtonData( "Upload File", "Upload XML", assemblyName, "GarbeRen.Revit.Commands.UploadXmlFiles" );
            btnCloudUploadFile.AvailabilityClassName = "GarbeRen.Revit.Commands.CloudModelUploadAvailability";
            btnCloudUploadFile.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.UploadCloud-16.png" );
            btnCloudUploadFile.ToolTip = "Click this button to upload the files selected in the File Transfer Selection of the Autodesk Docs tab in the GarbeRen settings.";
            btnCloudUploadFile.SetContextualHelp( contextHelp );



            // Pulldown entries appear in the order they are added.
            btnCloudModelBtn.AddPushButton( btnCloudModelSettings );
            btnCloudModelBtn.AddPushButton( btnCloudModelUpload );
            btnCloudModelBtn.AddPushButton( btnCloudDownloadFile );
            btnCloudModelBtn.AddPushButton( btnCloudUploadFile );



            // Settings is added straight to the main panel after the Resources and Cloud Model
            // pulldowns, so it is the third large item from the left. Its availability class,
            // SettingsAvailability, is shared with the Auto Dim, Master Set and Detail settings
            // buttons.
            PushButtonData GarbeRenSettings = new PushButtonData( "Settings", "Settings", assemblyName, "GarbeRen.Revit.Commands.EditSettings" );
            GarbeRenSettings.AvailabilityClassName = "GarbeRen.Revit.Commands.SettingsAvailability";
            GarbeRenSettings.Image = GetEmbeddedImage( "GarbeRen.Revit.Settings_16.png" );
            GarbeRenSettings.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Settings_32.png" );
            GarbeRenSettings.ToolTip = "Opens the GarbeRen settings dialog.";
            GarbeRenSettings.SetContextualHelp( contextHelp );
            var itm = GarbeRenPanel.AddItem( GarbeRenSettings );

            // Options Palette is the fourth and last item on the main panel and runs EditOptions.
            // It uses GarbeRenAvailability, the general availability class that many buttons below
            // also name.
            PushButtonData optionPaletteBtn = new PushButtonData( "Options Palette", "Options\r\nPalette", assemblyName, "GarbeRen.Revit.Commands.EditOptions" );
            optionPaletteBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            optionPaletteBtn.Image = GetEmbeddedImage( "GarbeRen.Revit.Multiple Choice_16.png" );
            optionPaletteBtn.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Multiple Choice_32.png" );
            optionPaletteBtn.ToolTip = "Opens the options palette.";
            optionPaletteBtn.SetContextualHelp( contextHelp );
            GarbeRenPanel.AddItem( optionPaletteBtn );




            // Panels appear on the tab from left to right in the order they are created. Utilities
            // is the second, and moving this call moves the panel along with every item added to
            // it.
            RibbonPanel utilitiesPanel = uiApp.CreateRibbonPanel( "GarbeRen", "Utilities" );

            // This button goes into the three-item stack below, where Revit shows the small Image.
            // LargeImage would only be seen if the button were placed on the panel on its own.
            PushButtonData btnElevationTag = new PushButtonData( "Elevation Assistant", "Elevation Assistant", assemblyName, "GarbeRen.Revit.Commands.ElevationAssistant" );
            btnElevationTag.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnElevationTag.Image = GetEmbeddedImage( "GarbeRen.Revit.marker-16.png" );
            btnElevationTag.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.marker-32.png" );
            btnElevationTag.ToolTip = "Opens the Section/Elevation View Marker dialog to assist with annotating Section/Elevation Views.";
            btnElevationTag.SetContextualHelp( contextHelp );

            // Scope Box Select is built here but goes into the second stack, with Link Manager and
            // the Rule Tools pulldown, not into the first.
            PushButtonData btnSelByScopeBox = new PushButtonData( "Select Objects by Scope Box", "Scope Box Select", assemblyName, "GarbeRen.Revit.Commands.SelectObjectsByScopeBox" );
            btnSelByScopeBox.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnSelByScopeBox.Image = GetEmbeddedImage( "GarbeRen.Revit.select-none-16.png" );
            btnSelByScopeBox.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.select-none-32.png" );
            btnSelByScopeBox.ToolTip = "Selects all objects within scope box limits.";
            btnSelByScopeBox.SetContextualHelp( contextHelp );

            PushButtonData setRefPlaneSBtn = new PushButtonData( "Set Reference Plane Scope Box", "Set Ref Plane Scope Box", assemblyName, "GarbeRen.Revit.Commands.SetRefPlaneScopeBox" );
            setRefPlaneSBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            setRefPlaneSBtn.Image = GetEmbeddedImage( "GarbeRen.Revit.Ref Plane Scope Box_16.png" );
            setRefPlaneSBtn.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Ref Plane Scope Box_32.png" );
            setRefPlaneSBtn.ToolTip = "Assigns a scope box to selected reference plane.";
            setRefPlaneSBtn.SetContextualHelp( contextHelp );

            // The first stack is Select <not associated>, then Set Ref Plane Scope Box, then
            // Elevation Assistant, from top to bottom. This data object is the top one.
            PushButtonData btnSelBySketch = new PushButtonData( "Select Not Associated", "Select <not associated>", assemblyName, "GarbeRen.Revit.Commands.SelectNotAssociated" );
            btnSelBySketch.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnSelBySketch.Image = GetEmbeddedImage( "GarbeRen.Revit.select-all-16.png" );
            btnSelBySketch.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.select-all-32.png" );
            btnSelBySketch.ToolTip = "Selects all Face Based families and Model Lines with a <non associated> workplane. This tool is useful in identifying project elements that will be restricted to movement along their sketch plane for Scope Box options. It is recommended to associate these elements to a selectable object.";
            btnSelBySketch.SetContextualHelp( contextHelp );

            // Stacked items are drawn top to bottom in argument order. AddStackedItems accepts
            // only two or three items.
            utilitiesPanel.AddStackedItems( btnSelBySketch, setRefPlaneSBtn, btnElevationTag );

            // Find & Replace is built now but placed last on the panel, after the licence flag
            // decides whether it shares a stack with the converter.
            PushButtonData btnFindReplaceOptionRule = new PushButtonData( "Find and Replace Option Rule", "Find & Replace", assemblyName, "GarbeRen.Revit.Commands.FindAndReplaceOptionRule" );
            btnFindReplaceOptionRule.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnFindReplaceOptionRule.Image = GetEmbeddedImage( "GarbeRen.Revit.find-and-replace_16.png" );
            btnFindReplaceOptionRule.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.find-and-replace_32.png" );
            btnFindReplaceOptionRule.ToolTip = "Finds and replaces text within all project option rules.";
            btnFindReplaceOptionRule.SetContextualHelp( contextHelp );


            // Link Manager is the only button in this method that uses
            // ManageLinkPathsAvailability, so changes to that class affect this button alone.
            PushButtonData btnLinkManager = new PushButtonData( "Link Manager", "Link Manager", assemblyName, "GarbeRen.Revit.Commands.LinkManager" );
            btnLinkManager.AvailabilityClassName = "GarbeRen.Revit.Commands.ManageLinkPathsAvailability";
            btnLinkManager.Image = GetEmbeddedImage( "GarbeRen.Revit.link-16.png" );
            btnLinkManager.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.link-32.png" );
            btnLinkManager.ToolTip = "Opens the Link Manager utility that provides useful tools for managing link visibility inside project views and for repathing any Revit or CAD links that may be missing or must be relocated.";
            btnLinkManager.SetContextualHelp( contextHelp );


            PulldownButtonData btnCopyToolsMenu = new PulldownButtonData( "Copy Tools", "Rule Tools" );

            // The returned list follows argument order. Index 2 is therefore the pulldown, and it
            // must be cast after stacking because data objects cannot have push buttons added to
            // them.
            var items = utilitiesPanel.AddStackedItems( btnSelByScopeBox, btnLinkManager, btnCopyToolsMenu );
            // A direct cast is used here. A wrong item type would throw InvalidCastException,
            // where the as-casts elsewhere would give null.
            PulldownButton btnCopyTools = (PulldownButton) items[2];
            // Only the small Image is set on this pulldown, because it sits in a stack where items
            // are drawn at small size.
            btnCopyTools.Image = GetEmbeddedImage( "GarbeRen.Revit.Settings_16.png" );
            btnCopyTools.ToolTip = "A collection of tools to provide greater control in managing GarbeRen rules when copying content or grooming content.";



            // All four Rule Tools entries take CopyToolsAvailability, so they are enabled and
            // disabled together.
            PushButtonData copyWithRulesBtn = new PushButtonData( "Copy With Rules", "Copy With Rules", assemblyName, "GarbeRen.Revit.Commands.CopyWithRules" );
            // AvailabilityClassName is set on the returned button after AddPushButton, not on the
            // data object, and that works equally well.
            var trnCopyWithRules = btnCopyTools.AddPushButton( copyWithRulesBtn );
            trnCopyWithRules.ToolTip = "Copies selected elements while retaining the originally applied rules.";
            trnCopyWithRules.AvailabilityClassName = "GarbeRen.Revit.Commands.CopyToolsAvailability";

            // Copy Without Rules, Remove Rules and Match Rules set no image, and none of the four
            // Rule Tools entries sets contextual help.
            PushButtonData copyWithOutRulesBtn = new PushButtonData( "Copy Without Rules", "Copy Without Rules", assemblyName, "GarbeRen.Revit.Commands.CopyWithOutRules" );
            var trnCopyWithoutRules = btnCopyTools.AddPushButton( copyWithOutRulesBtn );
            trnCopyWithoutRules.ToolTip = "Copies selected elements while removing the originally applied rules.";
            trnCopyWithoutRules.AvailabilityClassName = "GarbeRen.Revit.Commands.CopyToolsAvailability";

            PushButtonData removeRulesBtn = new PushButtonData( "Remove Rules", "Remove Rules", assemblyName, "GarbeRen.Revit.Commands.RemoveRules" );
            var trnRemoveRules = btnCopyTools.AddPushButton( removeRulesBtn );
            trnRemoveRules.ToolTip = "Removes any existing rules from the selection.";
            trnRemoveRules.AvailabilityClassName = "GarbeRen.Revit.Commands.CopyToolsAvailability";

            // Match Rules is the fourth and last Rule Tools entry. Entries appear in the pulldown
            // in the order they are added.
            PushButtonData btnMatchRules = new PushButtonData( "Match Rules", "Match Rules", assemblyName, "GarbeRen.Revit.Commands.MatchRules" );
            var trnMatchRules = btnCopyTools.AddPushButton( btnMatchRules );
            trnMatchRules.ToolTip = "Matches existing rules from one selected element to other selected elements. Rules can only be matched to elements within the same category.";
            trnMatchRules.AvailabilityClassName = "GarbeRen.Revit.Commands.CopyToolsAvailability";

            // RDO Converter - conditionally added based on license feature detection
            if (RdoConverterLicensed)
            {
                // The converter button is created only if the licence allowed it at startup. Once
                // it is on the ribbon, RdoConverterAvailability still decides whether it is
                // enabled.
                PushButtonData btnRdoConverter = new PushButtonData( "Convert RDO to GarbeRen", "RDO Converter", assemblyName, "GarbeRen.Revit.Commands.ConvertRdoToGarbeRen" );
                btnRdoConverter.AvailabilityClassName = "GarbeRen.Revit.Commands.RdoConverterAvailability";
                btnRdoConverter.Image = GetEmbeddedImage( "GarbeRen.Revit.Settings_16.png" );
                btnRdoConverter.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Settings_32.png" );
                btnRdoConverter.ToolTip = "Converts a Revit Design Option (RDO) into a GarbeRen Scope Box Option.";
                btnRdoConverter.SetContextualHelp( contextHelp );

                // When the converter is licensed, Find & Replace and the converter form a two-item
                // stack and show their small sixteen-pixel images.
                utilitiesPanel.AddStackedItems( btnFindReplaceOptionRule, btnRdoConverter );
            }
            else
            {
                // Without the converter, Find & Replace stands alone as a large button showing its
                // LargeImage. The Utilities layout therefore differs between the two licence
                // states.
                utilitiesPanel.AddItem( btnFindReplaceOptionRule );
            }




            // Auto Dimension is the third panel. It holds one large settings button, a three-item
            // stack, and a slide-out with one more button.
            RibbonPanel autoDimPanel = uiApp.CreateRibbonPanel( "GarbeRen", "Auto Dimension" );

            // SettingsAvailability is shared by four buttons: the main Settings, this one, Master
            // Set Settings and Detail Settings.
            PushButtonData btnEditAutoDimSettings = new PushButtonData( "Auto Dimension Settings", "Auto Dim\r\nSettings", assemblyName, "GarbeRen.Revit.Commands.EditAutoDimSettings" );
            btnEditAutoDimSettings.AvailabilityClassName = "GarbeRen.Revit.Commands.SettingsAvailability";
            btnEditAutoDimSettings.Image = GetEmbeddedImage( "GarbeRen.Revit.Settings_16.png" );
            btnEditAutoDimSettings.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Settings_32.png" );
            btnEditAutoDimSettings.ToolTip = "Opens the auto dimension settings dialog.";
            btnEditAutoDimSettings.SetContextualHelp( contextHelp );

            // Ext Opening has its own availability class, while the two interior tools stacked
            // with it use the general GarbeRenAvailability.
            PushButtonData btnAutoDimEO = new PushButtonData( "Exterior Opening Auto Dimension", "Ext Opening", assemblyName, "GarbeRen.Revit.Commands.AddEditExtOpeningAutoDim" );
            btnAutoDimEO.AvailabilityClassName = "GarbeRen.Revit.Commands.ExtOpeningAutoDimAvailability";
            btnAutoDimEO.Image = GetEmbeddedImage( "GarbeRen.Revit.closed-window-16.png" );
            btnAutoDimEO.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.closed-window-32.png" );
            btnAutoDimEO.ToolTip = "Assigns exterior opening auto dimensions to selected openings.";
            btnAutoDimEO.SetContextualHelp( contextHelp );

            PushButtonData btnAutoDimIntDimLines = new PushButtonData( "Interior Auto Dimesnion", "Int Dimension", assemblyName, "GarbeRen.Revit.Commands.AddEditInteriorAutoDimension" );
            btnAutoDimIntDimLines.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnAutoDimIntDimLines.Image = GetEmbeddedImage( "GarbeRen.Revit.grip-lines-dashed-16.png" );
            btnAutoDimIntDimLines.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.grip-lines-dashed-32.png" );
            btnAutoDimIntDimLines.ToolTip = "Assigns interior auto dimension data to detail lines.";
            btnAutoDimIntDimLines.SetContextualHelp( contextHelp );

            PushButtonData btnAutoDimIntWallOverride = new PushButtonData( "Interior Auto Dimesnion Wall Override", "Int Wall Override", assemblyName, "GarbeRen.Revit.Commands.AddEditIntAutoDimWallOverride" );
            btnAutoDimIntWallOverride.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnAutoDimIntWallOverride.Image = GetEmbeddedImage( "GarbeRen.Revit.tune-16.png" );
            btnAutoDimIntWallOverride.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.tune-32.png" );
            btnAutoDimIntWallOverride.ToolTip = "Assigns interior auto dimension wall override to selected walls.";
            btnAutoDimIntWallOverride.SetContextualHelp( contextHelp );

            PushButtonData btnAutoDimAutoPlaceExt = new PushButtonData( "Auto Place Exterior AutoDim", "Auto Place\r\nExt Dims", assemblyName, "GarbeRen.Revit.Commands.AutoPlaceExtAutoDims" );
            btnAutoDimAutoPlaceExt.AvailabilityClassName = "GarbeRen.Revit.Commands.AutoPlaceExtAutoDimAvailability";
            btnAutoDimAutoPlaceExt.Image = GetEmbeddedImage( "GarbeRen.Revit.dim-lines-16.png" );
            btnAutoDimAutoPlaceExt.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.dim-lines-32.png" );
            btnAutoDimAutoPlaceExt.ToolTip = "Automatically places exterior AutoDim(GarbeRen) annotations at wall corners, T-connections, and openings.";
            btnAutoDimAutoPlaceExt.SetContextualHelp( contextHelp );


            // Items added after AddSlideOut go into the panel's hidden slide-out area. So the
            // settings button and the three stacked tools stay visible, and Auto Place Ext Dims
            // only appears when the panel is expanded.
            autoDimPanel.AddItem( btnEditAutoDimSettings );

            autoDimPanel.AddStackedItems( btnAutoDimEO, btnAutoDimIntDimLines, btnAutoDimIntWallOverride );

            autoDimPanel.AddSlideOut();

            autoDimPanel.AddItem( btnAutoDimAutoPlaceExt );




            // The Option panel is the fourth panel. From left to right it holds Scope Box, the
            // Property and Object pulldowns, and then two stacks.
            RibbonPanel optionPanel = uiApp.CreateRibbonPanel( "GarbeRen", "Option" );

            // Scope Box is the first large item on the Option panel and runs AddEditScopeBoxOption
            // under ScopeBoxOptionAvailability.
            PushButtonData scopeBoxOptionBtn = new PushButtonData( "Scope Box Option", "Scope\r\nBox", assemblyName, "GarbeRen.Revit.Commands.AddEditScopeBoxOption" );
            scopeBoxOptionBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.ScopeBoxOptionAvailability";
            scopeBoxOptionBtn.Image = GetEmbeddedImage( "GarbeRen.Revit.Group Objects_16.png" );
            scopeBoxOptionBtn.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Group Objects_32.png" );
            scopeBoxOptionBtn.ToolTip = "Assigns scope box option conditions to selected scope box.";
            scopeBoxOptionBtn.SetContextualHelp( contextHelp );
            optionPanel.AddItem( scopeBoxOptionBtn );

            PulldownButtonData propertyOptionMenu = new PulldownButtonData( "Property Option", "Property" );
            // Property and Object are pulldowns directly on the Option panel, followed by two
            // stacks of three. Each stack call needs exactly the three data objects built just
            // before it.
            PulldownButton btnProperty = optionPanel.AddItem( propertyOptionMenu ) as PulldownButton;
            btnProperty.ToolTip = "A collection of tools to assign property option conditions to objects, views, and project information.";
            btnProperty.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Edit Property_32.png" );

            PushButtonData propertyOption = new PushButtonData( "Property Option", "Property", assemblyName, "GarbeRen.Revit.Commands.AddEditPropertyOption" );
            var tr01 = btnProperty.AddPushButton( propertyOption );
            // The first three Property entries share PropertyOptionAvailability. Batch and Linked
            // File, added after them, use the general class instead.
            tr01.AvailabilityClassName = "GarbeRen.Revit.Commands.PropertyOptionAvailability";
            tr01.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Edit Property_16.png" );
            tr01.ToolTip = "Assigns property option conditions to selected objects.";
            tr01.SetContextualHelp( contextHelp );

            PushButtonData propertyOptionActiveView = new PushButtonData( "Active View Property Option", "Active View", assemblyName, "GarbeRen.Revit.Commands.AddEditActiveViewPropertyOption" );
            var tr02 = btnProperty.AddPushButton( propertyOptionActiveView );
            tr02.AvailabilityClassName = "GarbeRen.Revit.Commands.PropertyOptionAvailability";
            tr02.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Edit Property_16.png" );
            tr02.ToolTip = "Assigns property option conditions to the active view.";
            tr02.SetContextualHelp( contextHelp );

            PushButtonData propertyOptionProjectInfo = new PushButtonData( "Project Information Property Option", "Project Information", assemblyName, "GarbeRen.Revit.Commands.AddEditProjectInfoPropertyOption" );
            var tr03 = btnProperty.AddPushButton( propertyOptionProjectInfo );
            tr03.AvailabilityClassName = "GarbeRen.Revit.Commands.PropertyOptionAvailability";
            tr03.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Edit Property_16.png" );
            tr03.ToolTip = "Assigns property option conditions to project information.";
            tr03.SetContextualHelp( contextHelp );

            // Batch runs BatchOptionBrowser. Its caption, its name and its command class all
            // differ, so search for the class name when tracing what the entry does.
            PushButtonData batchOptionBtn = new PushButtonData( "Batch Options", "Batch", assemblyName, "GarbeRen.Revit.Commands.BatchOptionBrowser" );
            var tr04 = btnProperty.AddPushButton( batchOptionBtn );
            tr04.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            tr04.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Edit Property_16.png" );
            tr04.ToolTip = "Opens the batch option browser dialog.";
            tr04.SetContextualHelp( contextHelp );

            // This entry shares its name and label with the stacked Workset/Linked File data
            // below, but the two live in different containers. The separate linkedFileOption
            // object below is never added to the panel.
            PushButtonData linkedFileOptionBtn = new PushButtonData( "Linked File Option", "Linked File", assemblyName, "GarbeRen.Revit.Commands.LinkedFileOptionDialog" );
            var tr05 = btnProperty.AddPushButton( linkedFileOptionBtn );
            tr05.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            tr05.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Edit Property_16.png" );
            tr05.ToolTip = "Assigns Linked File option conditions to project links to alter their file paths when solving.";
            tr05.SetContextualHelp( contextHelp );


            PulldownButtonData objectOptionMenu = new PulldownButtonData( "Object Option", "Object" );
            PulldownButton btnObjectOption = optionPanel.AddItem( objectOptionMenu ) as PulldownButton;
            btnObjectOption.ToolTip = "A collection of tools to assign object option conditions to objects.";
            btnObjectOption.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Puzzle_32.png" );

            PushButtonData objectOption = new PushButtonData( "Object Option", "Object", assemblyName, "GarbeRen.Revit.Commands.AddEditObjectOption" );
            var tp01 = btnObjectOption.AddPushButton( objectOption );
            // Both Object entries use ObjectOptionAvailability, so they are enabled and disabled
            // together.
            tp01.AvailabilityClassName = "GarbeRen.Revit.Commands.ObjectOptionAvailability";
            tp01.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Puzzle_16.png" );
            tp01.ToolTip = "Assigns object option conditions to selected objects.";
            tp01.SetContextualHelp( contextHelp );

            PushButtonData objectOptionActiveView = new PushButtonData( "Active View Object Option", "Active View", assemblyName, "GarbeRen.Revit.Commands.AddEditActiveViewObjectOption" );
            var tp02 = btnObjectOption.AddPushButton( objectOptionActiveView );
            tp02.AvailabilityClassName = "GarbeRen.Revit.Commands.ObjectOptionAvailability";
            tp02.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Puzzle_16.png" );
            tp02.ToolTip = "Assigns object option conditions to the active view.";
            tp02.SetContextualHelp( contextHelp );


            // Text is the top item of the first three-item stack on the Option panel. In that
            // stack it shows the small Generic Text image.
            PushButtonData textOption = new PushButtonData( "Text Option", "Text", assemblyName, "GarbeRen.Revit.Commands.AddEditTextOption" );
            textOption.AvailabilityClassName = "GarbeRen.Revit.Commands.TextOptionAvailability";
            textOption.Image = GetEmbeddedImage( "GarbeRen.Revit.Generic Text_16.png" );
            textOption.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Generic Text_32.png" );
            textOption.ToolTip = "Assigns text option conditions to selected text notes.";
            textOption.SetContextualHelp( contextHelp );


            PushButtonData transformOption = new PushButtonData( "Transform Option", "Transform", assemblyName, "GarbeRen.Revit.Commands.AddEditTransformOption" );
            transformOption.AvailabilityClassName = "GarbeRen.Revit.Commands.TransformOptionAvailability";
            transformOption.Image = GetEmbeddedImage( "GarbeRen.Revit.One Way Transition_16.png" );
            transformOption.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.One Way Transition_32.png" );
            transformOption.ToolTip = "Assigns transform option conditions (move, rotate, mirror) to selected objects.";
            transformOption.SetContextualHelp( contextHelp );


            // Option Assistant runs CreateMasterProjectFromBaseplan. The caption and the command
            // class name differ, so search for the class name when tracing this button.
            PushButtonData createMasterProject = new PushButtonData(
                 "Option Assistant", "Option Assistant", assemblyName, "GarbeRen.Revit.Commands.CreateMasterProjectFromBaseplan" );
            createMasterProject.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            createMasterProject.Image = GetEmbeddedImage( "GarbeRen.Revit.stacked-blocks-16.png" );
            createMasterProject.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.stacked-blocks-32.png" );
            createMasterProject.ToolTip = "Creates a master project village from a baseplan. Copies geometry into quadrant slots with scope boxes, reference planes, and option logic.";
            createMasterProject.SetContextualHelp( contextHelp );

            optionPanel.AddStackedItems( textOption, transformOption, createMasterProject );



            // Workset reuses the Edit Property icons and the general availability class. It is the
            // top item of the second stack.
            PushButtonData workSetOption = new PushButtonData( "Workset Options", "Workset", assemblyName, "GarbeRen.Revit.Commands.WorksetOptions" );
            workSetOption.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            workSetOption.Image = GetEmbeddedImage( "GarbeRen.Revit.Edit Property_16.png" );
            workSetOption.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Edit Property_32.png" );
            workSetOption.ToolTip = "Assigns workset option conditions to existing worksets.";
            workSetOption.SetContextualHelp( contextHelp );


            PushButtonData linkedFileOption = new PushButtonData( "Linked File Option", "Linked File", assemblyName, "GarbeRen.Revit.Commands.AddEditLinkedOption" );
            linkedFileOption.AvailabilityClassName = "GarbeRen.Revit.Commands.LinkedFileOptionAvailability";
            linkedFileOption.Image = GetEmbeddedImage( "GarbeRen.Revit.link-16.png" );
            linkedFileOption.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.link-32.png" );
            linkedFileOption.ToolTip = "Assigns linked file option conditions (visability) to selected objects.";
            linkedFileOption.SetContextualHelp( contextHelp );


            PushButtonData globalParameterOption = new PushButtonData( "Global Parameter Options", "Global Parameter", assemblyName, "GarbeRen.Revit.Commands.GlobalParameterOptions" );
            globalParameterOption.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            globalParameterOption.Image = GetEmbeddedImage( "GarbeRen.Revit.hashtag-16.png" );
            globalParameterOption.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.hashtag-32.png" );
            globalParameterOption.ToolTip = "Assigns global paramater option conditions to existing global parameters.";
            globalParameterOption.SetContextualHelp( contextHelp );


            PushButtonData optionBrowser = new PushButtonData( "Option Browser", "Option Browser", assemblyName, "GarbeRen.Revit.Commands.OptionBrowser" );
            optionBrowser.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            optionBrowser.Image = GetEmbeddedImage( "GarbeRen.Revit.Browse_16.png" );
            optionBrowser.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Browse_32.png" );
            optionBrowser.ToolTip = "Opens the option browser dialog.";
            optionBrowser.SetContextualHelp( contextHelp );


            // The second stack is Workset, Global Parameter and Option Browser, from top to
            // bottom.
            optionPanel.AddStackedItems( workSetOption, globalParameterOption, optionBrowser );





            // The Label panel is the fifth panel. It holds only the Off and On pulldowns, whose
            // entries are filled in below.
            RibbonPanel labelPanel = uiApp.CreateRibbonPanel( "GarbeRen", "Label" );

            // The Off and On pulldowns are filled in alternating add/delete pairs. Each pair's
            // entries are added to their own menu in the order shown.
            PulldownButtonData deleteAllLabelsMenu = new PulldownButtonData( "Delete All Option Labels", "Off" );
            // Off is added before On, so it sits to the left of On on the Label panel.
            PulldownButton btnOff = labelPanel.AddItem( deleteAllLabelsMenu ) as PulldownButton;
            btnOff.ToolTip = "A collection of tools to hide all option labels or specific types of option labels.";
            btnOff.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Minus Math_32.png" );

            // Each Off entry has the same caption as its On counterpart, such as Object or
            // Property. Only the pulldown it sits in tells the user whether the entry adds or
            // deletes.
            PushButtonData deleteAllLabels = new PushButtonData( "Delete All Option Labels", "Off", assemblyName, "GarbeRen.Revit.Commands.DeleteAllOptionLabels" );
            var tp11 = btnOff.AddPushButton( deleteAllLabels );
            tp11.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            tp11.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Minus Math_16.png" );
            tp11.ToolTip = "Delete all option labels.";
            tp11.SetContextualHelp( contextHelp );


            PulldownButtonData addAllLabelsMenu = new PulldownButtonData( "Add All Option Labels", "On" );
            PulldownButton btnOn = labelPanel.AddItem( addAllLabelsMenu ) as PulldownButton;
            btnOn.ToolTip = "A collection of tools to show all option labels or specific types of option labels.";
            btnOn.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Plus Math_32.png" );

            PushButtonData addAllLabels = new PushButtonData( "Add All Option Labels", "On", assemblyName, "GarbeRen.Revit.Commands.AddAllOptionLabels" );
            var yellowIns = btnOn.AddPushButton( addAllLabels );
            yellowIns.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            yellowIns.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Plus Math_16.png" );
            yellowIns.ToolTip = "Add all option labels.";
            yellowIns.SetContextualHelp( contextHelp );




            // On the Label panel, InPlaceOptionLabelsAvailability covers every entry except the
            // Scope Box pair and the Ext Dimension pair.
            PushButtonData addOptionObjectLabels = new PushButtonData( "Add Object Option Labels", "Object", assemblyName, "GarbeRen.Revit.Commands.AddObjectOptionLabels" );
            var addObjLbl = btnOn.AddPushButton( addOptionObjectLabels );
            addObjLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            addObjLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Puzzle_16.png" );
            addObjLbl.ToolTip = "Add object option labels.";
            addObjLbl.SetContextualHelp( contextHelp );

            PushButtonData deleteAllOptionObjectLabels = new PushButtonData( "Delete Object Option Labels", "Object", assemblyName, "GarbeRen.Revit.Commands.DeleteObjectOptionLabels" );
            var deleteObjLbl = btnOff.AddPushButton( deleteAllOptionObjectLabels );
            deleteObjLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            deleteObjLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Puzzle_16.png" );
            deleteObjLbl.ToolTip = "Delete object option labels.";
            deleteObjLbl.SetContextualHelp( contextHelp );

            PushButtonData addOptionPropertyLabels = new PushButtonData( "Add Property Option Labels", "Property", assemblyName, "GarbeRen.Revit.Commands.AddPropertyOptionLabels" );
            var addPropLbl = btnOn.AddPushButton( addOptionPropertyLabels );
            addPropLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            addPropLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Edit Property_16.png" );
            addPropLbl.ToolTip = "Add property option labels.";
            addPropLbl.SetContextualHelp( contextHelp );

            PushButtonData deleteAllOptionPropertyLabels = new PushButtonData( "Delete Property Option Labels", "Property", assemblyName, "GarbeRen.Revit.Commands.DeletePropertyOptionLabels" );
            var deletePropLbl = btnOff.AddPushButton( deleteAllOptionPropertyLabels );
            deletePropLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            deletePropLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Edit Property_16.png" );
            deletePropLbl.ToolTip = "Delete property option labels.";
            deletePropLbl.SetContextualHelp( contextHelp );

            PushButtonData addOptionTextLabels = new PushButtonData( "Add Text Option Labels", "Text", assemblyName, "GarbeRen.Revit.Commands.AddTextOptionLabels" );
            var addTxtLbl = btnOn.AddPushButton( addOptionTextLabels );
            addTxtLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            addTxtLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Generic Text_16.png" );
            addTxtLbl.ToolTip = "Add text option labels.";
            addTxtLbl.SetContextualHelp( contextHelp );

            PushButtonData deleteAllOptionTextLabels = new PushButtonData( "Delete Text Option Labels", "Text", assemblyName, "GarbeRen.Revit.Commands.DeleteTextOptionLabels" );
            var deleteTxtLbl = btnOff.AddPushButton( deleteAllOptionTextLabels );
            deleteTxtLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            deleteTxtLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Generic Text_16.png" );
            deleteTxtLbl.ToolTip = "Delete text option labels.";
            deleteTxtLbl.SetContextualHelp( contextHelp );

            PushButtonData addOptionTransformLabels = new PushButtonData( "Add Transform Option Labels", "Transform", assemblyName, "GarbeRen.Revit.Commands.AddTransformOptionLabels" );
            var addTrfmLbl = btnOn.AddPushButton( addOptionTransformLabels );
            addTrfmLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            addTrfmLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.One Way Transition_16.png" );
            addTrfmLbl.ToolTip = "Add transform option labels.";
            addTrfmLbl.SetContextualHelp( contextHelp );

            PushButtonData deleteAllOptionTransformLabels = new PushButtonData( "Delete Transform Option Labels", "Transform", assemblyName, "GarbeRen.Revit.Commands.DeleteTransformOptionLabels" );
            var deleteTrfmLbl = btnOff.AddPushButton( deleteAllOptionTransformLabels );
            deleteTrfmLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            deleteTrfmLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.One Way Transition_16.png" );
            deleteTrfmLbl.ToolTip = "Delete transform option labels.";
            deleteTrfmLbl.SetContextualHelp( contextHelp );

            PushButtonData addOptionScopeBoxLabels = new PushButtonData( "Add Scope Box Option Labels", "Scope Box", assemblyName, "GarbeRen.Revit.Commands.AddScopeBoxOptionLabels" );
            var addScopeLbl = btnOn.AddPushButton( addOptionScopeBoxLabels );
            // Scope box labels use a different availability class from the other label types, so
            // they can be disabled on their own.
            addScopeLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.DisplaceOptionLabelsAvailability";
            addScopeLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Group Objects_16.png" );
            addScopeLbl.ToolTip = "Add scope box option labels.";
            addScopeLbl.SetContextualHelp( contextHelp );

            PushButtonData deleteAllOptionScopeBoxLabels = new PushButtonData( "Delete Scope Box Option Labels", "Scope Box", assemblyName, "GarbeRen.Revit.Commands.DeleteScopeBoxOptionLabels" );
            var deleteScopeLbl = btnOff.AddPushButton( deleteAllOptionScopeBoxLabels );
            deleteScopeLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.DisplaceOptionLabelsAvailability";
            deleteScopeLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Group Objects_16.png" );
            deleteScopeLbl.ToolTip = "Delete scope box option labels.";
            deleteScopeLbl.SetContextualHelp( contextHelp );

            PushButtonData addOptionAdLabels = new PushButtonData( "Add Exterior Opening Auto Dim Labels", "Ext Opening", assemblyName, "GarbeRen.Revit.Commands.AddExtOpeningAutoDimLabels" );
            var addEoLbl = btnOn.AddPushButton( addOptionAdLabels );
            addEoLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            addEoLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.closed-window-16.png" );
            addEoLbl.ToolTip = "Add exterior opening auto dimension labels.";
            addEoLbl.SetContextualHelp( contextHelp );

            PushButtonData deleteAllOptionAdLabels = new PushButtonData( "Delete Exterior Opening Auto Dim Labels", "Ext Opening", assemblyName, "GarbeRen.Revit.Commands.DeleteExtOpeningAutoDimLabels" );
            var deleteEoLbl = btnOff.AddPushButton( deleteAllOptionAdLabels );
            deleteEoLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            deleteEoLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.closed-window-16.png" );
            deleteEoLbl.ToolTip = "Delete exterior opening auto dimension labels.";
            deleteEoLbl.SetContextualHelp( contextHelp );


            PushButtonData addOptionAdDLinesLabels = new PushButtonData( "Add Interior Auto Dimension Line Labels", "Int Dimension", assemblyName, "GarbeRen.Revit.Commands.AddIntAutoDimLineLabels" );
            var addIntDimeLbl = btnOn.AddPushButton( addOptionAdDLinesLabels );
            addIntDimeLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            addIntDimeLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.grip-lines-dashed-16.png" );
            addIntDimeLbl.ToolTip = "Add interior auto dimension line labels.";
            addIntDimeLbl.SetContextualHelp( contextHelp );

            PushButtonData deleteAllOptionAdDLinesLabels = new PushButtonData( "Delete Interior Auto Dimension Line Labels", "Int Dimension", assemblyName, "GarbeRen.Revit.Commands.DeleteIntAutoDimLineLabels" );
            var deleteIntDimeLbl = btnOff.AddPushButton( deleteAllOptionAdDLinesLabels );
            deleteIntDimeLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            deleteIntDimeLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.grip-lines-dashed-16.png" );
            deleteIntDimeLbl.ToolTip = "Delete interior auto dimension line labels.";
            deleteIntDimeLbl.SetContextualHelp( contextHelp );

            PushButtonData addOptionAdDWallOverrideLabels = new PushButtonData( "Add Interior Auto Dimension Wall Override Labels", "Int Wall Override", assemblyName, "GarbeRen.Revit.Commands.AddIntAutoDimWallOverrideLabels" );
            var addIntDimWLbl = btnOn.AddPushButton( addOptionAdDWallOverrideLabels );
            addIntDimWLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            addIntDimWLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.tune-16.png" );
            addIntDimWLbl.ToolTip = "Add interior auto dimension wall override labels.";
            addIntDimWLbl.SetContextualHelp( contextHelp );

            PushButtonData deleteOptionAdDWallOverrideLabels = new PushButtonData( "Delete Interior Auto Dimension Wall Override Labels", "Int Wall Override", assemblyName, "GarbeRen.Revit.Commands.DeleteIntAutoDimWallOverrideLabels" );
            var deleteIntDimWLbl = btnOff.AddPushButton( deleteOptionAdDWallOverrideLabels );
            deleteIntDimWLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            deleteIntDimWLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.tune-16.png" );
            deleteIntDimWLbl.ToolTip = "Delete interior auto dimension wall override labels.";
            deleteIntDimWLbl.SetContextualHelp( contextHelp );

            PushButtonData addOptionErrorLabels = new PushButtonData( "Add Error Option Labels", "Errors", assemblyName, "GarbeRen.Revit.Commands.AddErrorOptionLabels" );
            // Errors has an entry only in the On menu and no delete entry in Off. On ends up with
            // twelve entries and Off with eleven.
            var addErrLbl = btnOn.AddPushButton( addOptionErrorLabels );
            addErrLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            addErrLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.error-16.png" );
            addErrLbl.ToolTip = "Add error option labels.";
            addErrLbl.SetContextualHelp( contextHelp );


            // The Linked File delete entry is added before its add entry. Because the two go into
            // different pulldowns, the order of neither menu changes.
            PushButtonData deleteAllOptionLinkedFileLabels = new PushButtonData( "Delete Linked File Option Labels", "Linked File Option", assemblyName, "GarbeRen.Revit.Commands.DeleteLinkedFileOptionLabels" );
            var deleteLfLbl = btnOff.AddPushButton( deleteAllOptionLinkedFileLabels );
            deleteLfLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            deleteLfLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.link-16.png" );
            deleteLfLbl.ToolTip = "Delete linked file option labels.";
            deleteLfLbl.SetContextualHelp( contextHelp );

            PushButtonData addOptionLinkedFile = new PushButtonData( "Add Linked File Option Labels", "Linked File Option", assemblyName, "GarbeRen.Revit.Commands.AddLinkedFileLabels" );
            var addLfLbl = btnOn.AddPushButton( addOptionLinkedFile );
            addLfLbl.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            addLfLbl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.link-16.png" );
            addLfLbl.ToolTip = "Add linked file option labels.";
            addLfLbl.SetContextualHelp( contextHelp );



            // Ext Dimension is the last entry in both menus. Its pair uses ExtAutoDimAvailability
            // instead of the label availability classes.
            PushButtonData btnAutoDimAutoPlaceExtOn = new PushButtonData( "Add Exterior Auto Dimensions", "Ext Dimension", assemblyName, "GarbeRen.Revit.Commands.AddExteriorAutoDims" );
            var trdAut = btnOn.AddPushButton( btnAutoDimAutoPlaceExtOn );
            trdAut.AvailabilityClassName = "GarbeRen.Revit.Commands.ExtAutoDimAvailability";
            trdAut.Image = GetEmbeddedImage( "GarbeRen.Revit.dim-lines-16.png" );
            // Both image slots use the 16-pixel icon here.
            trdAut.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.dim-lines-16.png" );
            trdAut.ToolTip = "Add exterior auto dimensions. Recommended for the Baseplan and Solved drawings.";
            trdAut.SetContextualHelp( contextHelp );

            PushButtonData btnAutoDimAutoPlaceExtOff = new PushButtonData( "Delete Exterior Auto Dimensions", "Ext Dimension", assemblyName, "GarbeRen.Revit.Commands.DeleteExteriorAutoDims" );
            var trdDel = btnOff.AddPushButton( btnAutoDimAutoPlaceExtOff );
            trdDel.AvailabilityClassName = "GarbeRen.Revit.Commands.ExtAutoDimAvailability";
            trdDel.Image = GetEmbeddedImage( "GarbeRen.Revit.dim-lines-16.png" );
            trdDel.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.dim-lines-16.png" );
            trdDel.ToolTip = "Delete exterior auto dimensions. Recommended for the Baseplan and Solved drawings.";
            trdDel.SetContextualHelp( contextHelp );


            // Solve is the sixth panel. It holds the Preview and Project pulldowns, the Option
            // Sets and Lot Job buttons, the Multifamily pulldown, and a slide-out.
            RibbonPanel solvePanel = uiApp.CreateRibbonPanel( "GarbeRen", "Solve" );


            // The four Preview entries each name a different availability class, so each can be
            // enabled on its own.
            PulldownButtonData previewSolveMenu = new PulldownButtonData( "Preview", "Preview" );
            PulldownButton btnPreview = solvePanel.AddItem( previewSolveMenu ) as PulldownButton;
            btnPreview.ToolTip = "Access various project solving and preview options, including full and partial solves, scope box previews, and model restoration. Note: Some features are disabled in a workshare environment.";
            btnPreview.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.play-32.png" );

            PushButtonData solveMaster = new PushButtonData( "Full Preview", "Full Preview", assemblyName, "GarbeRen.Revit.Commands.SolvePreview" );
            var tr06 = btnPreview.AddPushButton( solveMaster );
            tr06.AvailabilityClassName = "GarbeRen.Revit.Commands.SolvePreviewAvailability";
            tr06.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.play-16.png" );
            tr06.ToolTip = "Solves active project for selected options and displays the cached results in a preview dialog. This is the preferred method for test solves. This feature is disabled in a workshare environment.";
            tr06.SetContextualHelp( contextHelp );

            // The separator sets Full Preview apart from the three entries below it: the two scope
            // box previews and Restore Model.
            btnPreview.AddSeparator();

            PushButtonData solveAboveBelow = new PushButtonData( "Scope Box Preview", "Scope Box Preview", assemblyName, "GarbeRen.Revit.Commands.SolveInPlace" );
            var tr07 = btnPreview.AddPushButton( solveAboveBelow );
            tr07.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveInPlaceAvailability";
            tr07.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.play-16.png" );
            tr07.ToolTip = "An efficient non-production preview method that temporarily solves user selected scope box options to the active project without requiring full project processing. The scope box preview will initiate with a typical option selection solve dialog. The temporarily solved scope box content will exist as a Revit model group allowing for interactive in-place edits that will also drive changes to the scope box content within its original pre-solved location.";
            tr07.SetContextualHelp( contextHelp );

            PushButtonData solveSBSelect = new PushButtonData( "Scope Box Partial Preview", "Scope Box Partial Preview", assemblyName, "GarbeRen.Revit.Commands.SolveInPlacePartial" );
            var tr07a = btnPreview.AddPushButton( solveSBSelect );
            tr07a.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveInPlacePartialAvailability";
            tr07a.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.play-16.png" );
            tr07a.ToolTip = "An efficient non-production preview method that temporarily solves user selected scope box options to the active project without requiring full project processing. The scope box 'partial' preview allows the user to select multiple scope box options to initiate and will ignore any option selection rules allowing multiple incompatible solved results to stack for overlapping comparison. The temporarily solved scope box content will exist as a Revit model group allowing for interactive in-place edits that will also drive changes to the scope box content within its original pre-solved location. ";
            tr07a.SetContextualHelp( contextHelp );


            // Restore Model runs ReverseSolveInPlace and comes last in the Preview list. As
            // elsewhere, the caption does not match the command class name.
            PushButtonData solveAboveBelowReverse = new PushButtonData( "Restore Model", "Restore Model", assemblyName, "GarbeRen.Revit.Commands.ReverseSolveInPlace" );
            var tr08 = btnPreview.AddPushButton( solveAboveBelowReverse );
            tr08.AvailabilityClassName = "GarbeRen.Revit.Commands.ReverseSolveInPlaceAvailability";
            tr08.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.play-16.png" );
            tr08.ToolTip = "Restores the model while saving changes made during a scope box preview or scope box partial solve";
            tr08.SetContextualHelp( contextHelp );


            PulldownButtonData solveToMenu = new PulldownButtonData( "Solve Project", "Project" );

            PulldownButton btnSolveToModels = solvePanel.AddItem( solveToMenu ) as PulldownButton;
            btnSolveToModels.ToolTip = "Execute solving operations for active and multiple projects, creating new projects based on selected options and automatically opening them upon completion.";
            btnSolveToModels.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Home_32.png" );


            PushButtonData solveProject = new PushButtonData( "Solve Active Project", "Project", assemblyName, "GarbeRen.Revit.Commands.SolveProject" );
            var tr12 = btnSolveToModels.AddPushButton( solveProject );
            // SolveProjectAvailability is shared by four buttons: Project, Multi-Project, Option
            // Sets and View Solve History. A change to that one class affects all of them.
            tr12.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveProjectAvailability";
            tr12.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Home_16.png" );
            tr12.ToolTip = "Solves the active project for selected options to create a new project and automatically opens the new project upon completion.";
            tr12.SetContextualHelp( contextHelp );

            PushButtonData solveMultipleProject = new PushButtonData( "Solve Multiple Projects", "Multi-Project", assemblyName, "GarbeRen.Revit.Commands.SolveMultipleProjects" );
            var tr13 = btnSolveToModels.AddPushButton( solveMultipleProject );
            tr13.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveProjectAvailability";
            tr13.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Home_16.png" );
            tr13.ToolTip = "Solves multiple project files for selected options.";
            tr13.SetContextualHelp( contextHelp );


            PushButtonData solveOptionColl = new PushButtonData( "Solve Option Sets", "Option Sets", assemblyName, "GarbeRen.Revit.Commands.SolveOptionSets" );
            solveOptionColl.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveProjectAvailability";
            solveOptionColl.Image = GetEmbeddedImage( "GarbeRen.Revit.Library_16.png" );
            solveOptionColl.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Library_32.png" );
            solveOptionColl.ToolTip = "Solves project(s) for selected option sets to create new option set projects.";
            solveOptionColl.SetContextualHelp( contextHelp );

            // This data object is the Lot Job button. It runs SolveLot under its own
            // SolveLotAvailability.
            PushButtonData solveFieldSpacing = new PushButtonData( "Solve Lot Job", "Lot Job", assemblyName, "GarbeRen.Revit.Commands.SolveLot" );
            solveFieldSpacing.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveLotAvailability";
            solveFieldSpacing.Image = GetEmbeddedImage( "GarbeRen.Revit.marker-16.png" );
            solveFieldSpacing.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.marker-32.png" );
            solveFieldSpacing.ToolTip = "Solves to create a new lot specific project with specified name, location and published documentation as defined by Lot Job settings and selected options.";
            solveFieldSpacing.SetContextualHelp( contextHelp );


            // This data object and the next three go into the two two-item stacks at the end of
            // the Solve panel, inside its slide-out.
            PushButtonData reloadProjectFileLinksBtn = new PushButtonData( "Reload Project File Links", "Reload Project File Links", assemblyName, "GarbeRen.Revit.Commands.ReloadProjectFileLinks" );
            reloadProjectFileLinksBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            reloadProjectFileLinksBtn.Image = GetEmbeddedImage( "GarbeRen.Revit.refresh-16.png" );
            reloadProjectFileLinksBtn.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.refresh-32.png" );
            reloadProjectFileLinksBtn.ToolTip = "Reload Project File Links.";
            reloadProjectFileLinksBtn.SetContextualHelp( contextHelp );


            PushButtonData solveHistoryBtn = new PushButtonData( "Solve History", "View Solve History", assemblyName, "GarbeRen.Revit.Commands.SolveHistory" );
            solveHistoryBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveProjectAvailability";
            solveHistoryBtn.Image = GetEmbeddedImage( "GarbeRen.Revit.time-machine-16.png" );
            solveHistoryBtn.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.time-machine-32.png" );
            solveHistoryBtn.ToolTip = "Opens the solve history browser and can be useful for troubleshooting solves with errors.";
            solveHistoryBtn.SetContextualHelp( contextHelp );

            PushButtonData serverMonitorBtn = new PushButtonData( "GarbeRen Remote Monitor", "GarbeRen Remote Monitor", assemblyName, "GarbeRen.Revit.Commands.ServerMonitor" );
            serverMonitorBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            serverMonitorBtn.Image = GetEmbeddedImage( "GarbeRen.Revit.heart-monitor-16.png" );
            serverMonitorBtn.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.heart-monitor-32.png" );
            serverMonitorBtn.ToolTip = "Opens the GarbeRen Remote Monitor to view progress of jobs.";
            serverMonitorBtn.SetContextualHelp( contextHelp );


            PushButtonData btnInsertMultifamilyRfa = new PushButtonData( "Insert Multifamily RFA", "Insert Multifamily Family", assemblyName, "GarbeRen.Revit.Commands.InsertMultifamilyRFA" );
            btnInsertMultifamilyRfa.AvailabilityClassName = "GarbeRen.Revit.Commands.InsertMultiFamAvailability";
            btnInsertMultifamilyRfa.Image = GetEmbeddedImage( "GarbeRen.Revit.Multifamily-16.png" );
            btnInsertMultifamilyRfa.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Multifamily-32.png" );
            btnInsertMultifamilyRfa.ToolTip = "Insert a multifamily family into the active project.";
            btnInsertMultifamilyRfa.SetContextualHelp( contextHelp );


            // Option Sets and Lot Job are large single buttons placed after the Preview and
            // Project pulldowns, in that order.
            solvePanel.AddItem( solveOptionColl );
            solvePanel.AddItem( solveFieldSpacing );


            // Multifamily is the last item outside the Solve slide-out. Create and Edit each have
            // their own availability class.
            PulldownButtonData btnMultifamSolve = new PulldownButtonData( "Multifamily Solve", "Multifamily" );
            PulldownButton multifam = solvePanel.AddItem( btnMultifamSolve ) as PulldownButton;
            multifam.ToolTip = "Create or edit a multi-unit townhome configuration.";
            multifam.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Multifamily-32.png" );

            PushButtonData solveMultifam = new PushButtonData( "Solve Multifamily", "Create", assemblyName, "GarbeRen.Revit.Commands.SolveMultifamily" );
            var btn1 = multifam.AddPushButton( solveMultifam );
            btn1.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveMultifamilyAvailability";
            btn1.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Multifamily-16.png" );
            btn1.ToolTip = "Solves multiple projects for a multi-unit townhome configuration at the same time.";
            btn1.SetContextualHelp( contextHelp );

            PushButtonData editMultifamily = new PushButtonData( "Edit Multifamily", "Edit", assemblyName, "GarbeRen.Revit.Commands.EditMultifamily" );
            var btn2 = multifam.AddPushButton( editMultifamily );
            btn2.AvailabilityClassName = "GarbeRen.Revit.Commands.EditMultifamilyAvailability";
            btn2.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Multifamily-16.png" );
            btn2.ToolTip = "Edit a previously solved multi-unit townhome configuration.";
            btn2.SetContextualHelp( contextHelp );

            // Everything added after this point, meaning both stacks below, is inside the Solve
            // panel's slide-out.
            solvePanel.AddSlideOut();
            // The first slide-out stack is Reload Project File Links over View Solve History.
            solvePanel.AddStackedItems( reloadProjectFileLinksBtn, solveHistoryBtn );
            // The second slide-out stack is Remote Monitor over Insert Multifamily Family.
            solvePanel.AddStackedItems( serverMonitorBtn, btnInsertMultifamilyRfa );



            // Master Set Tools is the seventh panel. It holds only stacked items, with no large
            // buttons.
            RibbonPanel masterLodPanel = uiApp.CreateRibbonPanel( "GarbeRen", "Master Set Tools" );

            PushButtonData btnProjectSettings = new PushButtonData( "Master Set Settings", "Master Set Settings", assemblyName, "GarbeRen.Revit.Commands.EditMasterSetSettings" );
            btnProjectSettings.AvailabilityClassName = "GarbeRen.Revit.Commands.SettingsAvailability";
            btnProjectSettings.Image = GetEmbeddedImage( "GarbeRen.Revit.Settings_16.png" );
            btnProjectSettings.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Settings_32.png" );
            btnProjectSettings.ToolTip = "Opens the master set settings dialog.";
            btnProjectSettings.SetContextualHelp( contextHelp );


            // CAD Link Views and Revit Link Views use the same icons and are placed together as
            // the two-item stack.
            PushButtonData btnDwgLinkView = new PushButtonData( "CAD Link Views", "CAD Link Views", assemblyName, "GarbeRen.Revit.Commands.InsertSolvedDWGLinks" );
            btnDwgLinkView.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnDwgLinkView.Image = GetEmbeddedImage( "GarbeRen.Revit.floor-plan-16.png" );
            btnDwgLinkView.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.floor-plan-32.png" );
            btnDwgLinkView.ToolTip = "Opens the CAD link views dialog.";
            btnDwgLinkView.SetContextualHelp( contextHelp );


            PushButtonData btnRvtLinkView = new PushButtonData( "Revit Link Views", "Revit Link Views", assemblyName, "GarbeRen.Revit.Commands.CreateSolvedRevitLinkViews" );
            btnRvtLinkView.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnRvtLinkView.Image = GetEmbeddedImage( "GarbeRen.Revit.floor-plan-16.png" );
            btnRvtLinkView.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.floor-plan-32.png" );
            btnRvtLinkView.ToolTip = "Opens the revit link views dialog.";
            btnRvtLinkView.SetContextualHelp( contextHelp );

            PushButtonData btnQuickSheet = new PushButtonData( "Quick Sheets", "Quick Sheets", assemblyName, "GarbeRen.Revit.Commands.QuickSheets" );
            btnQuickSheet.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnQuickSheet.Image = GetEmbeddedImage( "GarbeRen.Revit.quick-mode-on-16.png" );
            btnQuickSheet.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.quick-mode-on-32.png" );
            btnQuickSheet.ToolTip = "Opens the quick sheets dialog.";
            btnQuickSheet.SetContextualHelp( contextHelp );

            PushButtonData btnMasterSetPurgeUnused = new PushButtonData( "Purge Unused", "Purge Unused", assemblyName, "GarbeRen.Revit.Commands.PurgeMasterSet" );
            btnMasterSetPurgeUnused.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnMasterSetPurgeUnused.Image = GetEmbeddedImage( "GarbeRen.Revit.broom-16.png" );
            btnMasterSetPurgeUnused.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.broom-32.png" );
            btnMasterSetPurgeUnused.ToolTip = "Opens the purge unused dialog. Purges unused option set views and files.";
            btnMasterSetPurgeUnused.SetContextualHelp( contextHelp );


            // Two stacks on one panel: three items, then two. The argument counts must stay at two
            // or three.
            masterLodPanel.AddStackedItems( btnProjectSettings, btnQuickSheet, btnMasterSetPurgeUnused );

            masterLodPanel.AddStackedItems( btnDwgLinkView, btnRvtLinkView );




            // The spaces around the title are part of the panel name.
            RibbonPanel detailPanel = uiApp.CreateRibbonPanel( "GarbeRen", " Detail Management " );

            // Detail Settings tops the first Detail Management stack, above Assign Detail and
            // Collect Details. Assign Detail is the only one of these with its own availability
            // class, AssignDetailAvailability.
            PushButtonData btnAddEditDetail = new PushButtonData( "Detail Settings", "Detail\r\nSettings", assemblyName, "GarbeRen.Revit.Commands.EditDetailSettings" );
            btnAddEditDetail.AvailabilityClassName = "GarbeRen.Revit.Commands.SettingsAvailability";
            btnAddEditDetail.Image = GetEmbeddedImage( "GarbeRen.Revit.Settings_16.png" );
            btnAddEditDetail.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.Settings_32.png" );
            btnAddEditDetail.ToolTip = "The 'Detail Settings' feature provides fine-tuned control over key parameters for detail management and sheet generation within GarbeRen. This configuration tool streamlines the workflow and ensures precision and consistency in detail-related tasks. This powerful feature is accessed through the 'Detail Management' section of the GarbeRen tab, where users can define settings that determine how various functions work and improve control over details and sheets.";
            btnAddEditDetail.SetContextualHelp( contextHelp );


            PushButtonData btnAssignDetail = new PushButtonData( "Assign Detail", "Assign Detail", assemblyName, "GarbeRen.Revit.Commands.AssignDetail" );
            btnAssignDetail.AvailabilityClassName = "GarbeRen.Revit.Commands.AssignDetailAvailability";
            btnAssignDetail.Image = GetEmbeddedImage( "GarbeRen.Revit.link-16.png" );
            btnAssignDetail.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.link-32.png" );
            btnAssignDetail.ToolTip = "The 'Assign Detail' feature simplifies the process of linking specific detail views from the master detail project to corresponding detail bubbles in the current project. This feature provides an efficient way to link the desired detail views to the corresponding detail bubbles, ensuring accuracy and organization within the project. Select detail bubbles and select the corresponding detail from the master detail project to complete the assignments.";
            btnAssignDetail.SetContextualHelp( contextHelp );


            PushButtonData btnCollectDetail = new PushButtonData( "Collect Details", "Collect Details", assemblyName, "GarbeRen.Revit.Commands.CollectDetails" );
            btnCollectDetail.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnCollectDetail.Image = GetEmbeddedImage( "GarbeRen.Revit.find-and-replace_16.png" );
            btnCollectDetail.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.find-and-replace_32.png" );
            btnCollectDetail.ToolTip = "This feature manages details by collecting assigned detail bubbles from all project views, importing details from a linked master detail project, generating sheets using an assigned template, and back annotating sheet numbers on detail bubbles for reference.";
            btnCollectDetail.SetContextualHelp( contextHelp );


            // Update Details runs PurgeDetail. Its caption and command class differ, so search for
            // the class name when tracing it.
            PushButtonData btnPurgeDetail = new PushButtonData( "Update Details", "Update Details", assemblyName, "GarbeRen.Revit.Commands.PurgeDetail" );
            btnPurgeDetail.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnPurgeDetail.Image = GetEmbeddedImage( "GarbeRen.Revit.broom-16.png" );
            btnPurgeDetail.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.broom-32.png" );
            btnPurgeDetail.ToolTip = "The 'Update Details' feature serves the essential purpose of keeping detail bubbles up to date by identifying and resolving discrepancies between the detail bubbles and detail sheets. It checks for changes in sheet assignments and viewport numbers, ensuring that the detail bubbles accurately reflect the current project status. Use this feature when manually reordering details, changing viewport numbers, or as part of regular project maintenance to maintain consistency.";
            btnPurgeDetail.SetContextualHelp( contextHelp );


            PushButtonData btnBrowserDetail = new PushButtonData( "Detail Browser", "Detail Browser", assemblyName, "GarbeRen.Revit.Commands.DetailBrowser" );
            btnBrowserDetail.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            btnBrowserDetail.Image = GetEmbeddedImage( "GarbeRen.Revit.web_asset_16.png" );
            btnBrowserDetail.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.web_asset_32.png" );
            btnBrowserDetail.ToolTip = "The 'Detail Browser' feature is a powerful tool that streamlines and improves the management of detail information within the GarbeRen project. It provides a centralized view for reviewing, updating and organizing detail data, ensuring efficient management and data accuracy. Use it for reviewing and updating details, error checking and correction, bulk detail assignments, and as part of your regular detail management workflow.";
            btnBrowserDetail.SetContextualHelp( contextHelp );


            // Detail Management ends with a three-item stack and then a two-item stack of Update
            // Details and Detail Browser.
            detailPanel.AddStackedItems( btnAddEditDetail, btnAssignDetail, btnCollectDetail );
            detailPanel.AddStackedItems( btnPurgeDetail, btnBrowserDetail );



            // The Remote panel exists only for a server licence. The check is made once here, so
            // the ribbon does not change until Revit restarts.
            if ( GarbeRen.Common.QLM.LicenseTools.IsServer( lv ) )
            {
                // Created after all the standard panels, Remote appears to their right, before any
                // Beta or New Version panel.
                RibbonPanel serverPanel = uiApp.CreateRibbonPanel( "GarbeRen", "GarbeRen Remote" );
                // This button, like the Beta and New Version buttons, names no availability class,
                // unlike most buttons in this method.
                PushButtonData server = new PushButtonData( "Remote", "Remote", assemblyName, "GarbeRen.Revit.Commands.Server" );
                server.Image = GetEmbeddedImage( "GarbeRen.Revit.GarbeRen_16.png" );
                server.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.GarbeRen_32.png" );
                server.ToolTip = "Opens the GarbeRen Remote palette.";
                server.SetContextualHelp( contextHelp );
                serverPanel.AddItem( server );
            }

            // A beta build shows its file version as the button caption and skips the
            // newer-release lookup entirely.
            if ( BackwardCompatibleFactory.IsBetaApp() )
            {
                // FileVersionInfo reads the Win32 file version resource of the DLL on disk. This
                // can differ from the assembly version that the non-beta branch compares.
                Assembly a = Assembly.GetExecutingAssembly();
                FileVersionInfo fvi = FileVersionInfo.GetVersionInfo( a.Location );
                RibbonPanel betaPanel = uiApp.CreateRibbonPanel( "GarbeRen", "Beta" );
                // The caption is the file version string, so the ribbon shows exactly which beta
                // build is loaded.
                PushButtonData beta = new PushButtonData( "Beta", fvi.FileVersion, assemblyName, "GarbeRen.Revit.Commands.Beta" );
                beta.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.beta-32.png" );
                beta.Image = GetEmbeddedImage( "GarbeRen.Revit.beta-16.png" );
                beta.ToolTip = "You are using GarbeRen Beta Version: " + fvi.FileVersion;
                beta.SetContextualHelp( contextHelp );
                betaPanel.AddItem( beta );
            }
            else
            {
                // Everything in the version check is wrapped so that network, licence or parsing
                // failures only log a warning. If that happens, no New Version panel is added.
                try
                {
                    RibbonPanel myPanel;
                    string assemblyVersion = "";

                    // When the assembly version has all four parts, ToString gives them all, for
                    // example 5.2.3.0.
                    assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                    assemblyVersion = assemblyVersion.Substring( 0, assemblyVersion.LastIndexOf( "." ) );
                    QlmLicense thisLicense = lv.QlmLicenseObject;
                    string hfLVUrl = "";
                    string hfLVText = "";
                    string hfLVBuild = "";
                    string hfLVInfo = "";

                    // This asks the licence server for the latest builds of this product's major
                    // and minor version. The result can hold several versions separated by "/".
                    hfLVBuild = thisLicense.GetLatestVersion( String.Empty, thisLicense.ProductID, thisLicense.MajorVersion, thisLicense.MinorVersion, out hfLVUrl, out hfLVText, out hfLVInfo );

                    // The comparison below reads three parts. A version with only major.minor
                    // after trimming would fail at index 2 and land in the catch.
                    var myCurrentVersion = assemblyVersion.Split( "."[0] );
                    // The index on the literal yields a char, so the single-char Split overload is
                    // used. For example, "5.2.4 / 5.3.0" gives two entries, and each is trimmed in
                    // the loop.
                    var myLatestVersion = hfLVBuild.Split( "/"[0] );
                    // The entries are visited in the order the server returned them. The first
                    // entry with the same major version decides the outcome, and entries with a
                    // different major version are skipped.
                    foreach ( var myNewVersion in myLatestVersion )
                    {
                        // Trim removes the spaces left around each entry by the split, so " 5.3.0"
                        // parses the same as "5.3.0".
                        string myNew = myNewVersion.Trim();
                        // Each entry needs at least three numeric dot-separated parts. Non-numeric
                        // text makes Conversions.ToInteger throw, which is handled by the catch.
                        var aNewVersion = myNew.Split( "."[0] );
                        // The installed version is converted again on every pass of the loop, but
                        // its value is the same for every entry.
                        int iCurrent0 = Conversions.ToInteger( myCurrentVersion[0] );
                        int iCurrent1 = Conversions.ToInteger( myCurrentVersion[1] );
                        int iCurrent2 = Conversions.ToInteger( myCurrentVersion[2] );
                        // An entry such as "5.2" throws IndexOutOfRangeException at its third
                        // part. An empty entry fails to convert at its first part. Either way the
                        // catch below ends the check.
                        int iLatest0 = Conversions.ToInteger( aNewVersion[0] );
                        int iLatest1 = Conversions.ToInteger( aNewVersion[1] );
                        int iLatest2 = Conversions.ToInteger( aNewVersion[2] );

                        // A newer major version is never announced. Only releases within the
                        // installed major version count.
                        if ( iCurrent0 == iLatest0 )
                        {
                            // Newer means a higher minor version, or the same minor version with a
                            // higher build. For example, installed 5.2.3 against 5.2.4 or 5.3.0
                            // shows the panel, while 5.2.3 or 5.1.9 does not. The
                            // non-short-circuit & gives the same result as && here.
                            if ( iLatest1 > iCurrent1 || iLatest1 == iCurrent1 & iLatest2 > iCurrent2 )
                            {
                                // The panel is created only after a newer version is found, so at
                                // most one New Version panel is added.
                                myPanel = uiApp.CreateRibbonPanel( "GarbeRen", "New Version" );
                                // The button name contains the whole server string, while the
                                // caption shows only the matching entry.
                                PushButtonData newVersionBtn = new PushButtonData( hfLVBuild + " Available", myNew + " Available", assemblyName, "GarbeRen.Revit.Commands.GetLatestVersion" );
                                newVersionBtn.LargeImage = GetEmbeddedImage( "GarbeRen.Revit.new-32.png" );
                                newVersionBtn.Image = GetEmbeddedImage( "GarbeRen.Revit.new-16.png" );
                                newVersionBtn.ToolTip = "New version available. Please refer to release notes in the About dialog for more information.";
                                newVersionBtn.SetContextualHelp( contextHelp );
                                myPanel.AddItem( newVersionBtn );
                                break;
                            }
                            else
                            {
                                // The first same-major entry that isn't newer also ends the
                                // search, so later entries in the list are never looked at.
                                break;
                            }
                        }
                    }
                }
                catch ( Exception ex ) // error checking for connection and subscription
                {
                    // Only a warning is logged. Startup then continues with the updater
                    // registration as if no newer version existed.
                    Logger.LogWarning( ex );
                }
            }

            // The updater is tied to this add-in's id. It is registered last, after every earlier
            // step has succeeded. Registering the same updater id twice throws.
            _solTableSizeUpdater = new SelectedOptionsListSizeUpdater( uiApp.ActiveAddInId );
            // RegisterUpdater takes the updater instance and keys it by the id that its
            // GetUpdaterId returns. The instance is held in a field, so it stays referenced after
            // OnStartup returns.
            UpdaterRegistry.RegisterUpdater( _solTableSizeUpdater );

            // Reaching this return means that no exception escaped any earlier step. The version
            // check is the only part of the ribbon building that is guarded.
            return Result.Succeeded;
        }
    }
}
