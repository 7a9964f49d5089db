/*
 * Starts the Revit add-in. It first registers code-page encodings and an assembly resolver. It
 * then checks the license held in a settings file beside the add-in DLL and reads a feature flag
 * that decides whether the RDO converter button is built. Next it hooks handlers onto Revit's UI,
 * document and failure events, runs two setup helpers, and builds one ribbon tab of panels; each
 * button names a command class and an availability class inside this assembly. The remote, beta
 * and new-version panels appear only when their checks pass, and the method ends by registering a
 * model updater. Nothing returns early on a failed license check, so the full ribbon is built
 * either way.
 */
using Autodesk.Revit.UI;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Structure;
using GarbeRen.Common;
using GarbeRen.Common.QLM;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Revit.Commands;
using GarbeRen.DataIsolation;

namespace GarbeRen.Revit
{
    public partial class ExtApp : IExternalApplication
    {
        // Called when Revit starts up
        public Result OnStartup(UIControlledApplication uiApp)
        {
            // Registering the code-pages provider makes the legacy Windows code pages available to
            // Encoding.GetEncoding for the rest of the process. It is done first so that any later
            // code in this session that asks for such an encoding finds it.
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);

            var domain = AppDomain.CurrentDomain;
            // The resolver is attached before the license validator, the WPF helper and the
            // command types are touched. Any dependency the runtime cannot find on its own while
            // they load is therefore first offered to OnResolveAssembly rather than failing
            // outright.
            domain.AssemblyResolve += OnResolveAssembly;

            // thisApp is set before any event is subscribed or any ribbon item is created, so a
            // handler or command that reads it later sees this running instance and not an unset
            // value.
            thisApp = this;
            // Reading this static dependency property makes the runtime load the animated-GIF
            // library now, while the resolver above is already in place. The value itself is not
            // read again in this method.
            var imageBehaviorClass = WpfAnimatedGif.ImageBehavior.AutoStartProperty;
            Assembly thisAssembly = Assembly.GetExecutingAssembly();
            // The settings folder is taken from the location of the loaded add-in DLL and not from
            // the working directory, which for Revit is unrelated to the add-in. The settings file
            // must therefore be deployed beside the assembly.
            String folder = Path.GetDirectoryName(thisAssembly.Location);
            QlmSettingsFilePath = Path.Combine(folder, QlmSettingsFileName);
            // The validator is kept in lv and reused further down for the feature query, the
            // server-license check and the latest-version lookup, so it has to exist before any of
            // them run.
            lv = new GarbeRen.Common.QLM.LicenseValidator(QlmSettingsFilePath);
            // QlmValid only gates the feature query that follows. If it is false,
            // RdoConverterLicensed keeps its existing value and everything else in this method
            // still runs.
            QlmValid = LicenseTools.IsValid(lv, QlmSettingsFilePath, uiApp.MainWindowHandle, true);

            if (QlmValid)
            {
                try
                {
                    // With a debugger attached, the converter is treated as licensed without
                    // reading the server record at all.
                    if (Debugger.IsAttached)
                    {
                        // Because this branch skips the feature query entirely, a debug session
                        // always gets the stacked Find & Replace and RDO Converter layout,
                        // whatever the license says.
                        RdoConverterLicensed = true;
                    }
                    else
                    {
                        // If you query ServerLicenseInfo, it will return null if you haven't already called
                        // IsValid(trialAllowanceInDays) in LicenseValidator class or you haven't successfully called EnforceLicense(...)
                        // and RetreiveLicense(...) (neither method was called or one of them was called, but unsuccessfully).
                        QlmLicenseLib.ILicenseInfo licenseInfo = lv.ServerLicenseInfo;
                        // A null license record and an empty Features string both skip the parse.
                        // The flag is then left at its prior value rather than being forced to
                        // false.
                        if (licenseInfo is not null && !string.IsNullOrEmpty(licenseInfo.Features))
                        {
                            // The license object turns the features string into an int array. Only
                            // the entry at index 2 is consulted by this method.
                            int[] features = lv.QlmLicenseObject.ConvertFeaturesToArray(licenseInfo.Features);
                            // Index 2 must exist and equal exactly 1. For example, [1, 0, 1] sets
                            // the flag true, [1, 1] is too short and sets it false, and [0, 0, 2]
                            // sets it false because the value is not 1.
                            RdoConverterLicensed = features.Length > 2 && features[2] == 1;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception while reading the license record or parsing the features is
                    // recorded in the Visual Basic runtime error state and cleared again. The flag
                    // is forced to false, so a failed query only removes the converter button and
                    // startup carries on.
                    ProjectData.SetProjectError(ex);
                    RdoConverterLicensed = false;
                    ProjectData.ClearProjectError();
                }
            }

            // DialogBoxShowing is raised before Revit displays one of its own dialogs, which lets
            // DialogBoxShowing inspect it first. It is hooked on uiApp because it is a UI-level
            // event, unlike the document events further down.
            uiApp.DialogBoxShowing += new EventHandler<DialogBoxShowingEventArgs>(DialogBoxShowing);

            // ViewActivated fires on every change of active view, including a switch to a view of
            // a different open document, so the handler may see views from several documents.
            uiApp.ViewActivated += new EventHandler<ViewActivatedEventArgs>(ViewActivated);

            // Revit raises FailuresProcessing while it handles warnings and errors at the end of a
            // transaction. CheckWarnings therefore runs inside every commit that produces
            // failures, including commits made by this add-in's own commands.
            uiApp.ControlledApplication.FailuresProcessing += new EventHandler<FailuresProcessingEventArgs>(CheckWarnings);

            // Save and Save As raise separate events, which is why DocSaved and DocSavedAs are
            // hooked separately. Both are on the controlled application, so they fire for every
            // document in the session and not only for those this add-in opened.
            uiApp.ControlledApplication.DocumentSaved += new EventHandler<DocumentSavedEventArgs>(DocSaved);
            uiApp.ControlledApplication.DocumentSavedAs += new EventHandler<DocumentSavedAsEventArgs>(DocSavedAs);
            // DocumentClosed is raised after the document is gone, so DocClosed can only work from
            // the id in its arguments. The DocumentClosing hook below runs while the document is
            // still open.
            uiApp.ControlledApplication.DocumentClosed += new EventHandler<DocumentClosedEventArgs>(DocClosed);
            // DocOpened runs after each document finishes opening, whether it was opened by the
            // user or programmatically during this session.
            uiApp.ControlledApplication.DocumentOpened += new EventHandler<DocumentOpenedEventArgs>(DocOpened);

            // DockPaneVisChange receives visibility changes for every dockable pane, Revit's own
            // included, and not only for panes this add-in registers.
            uiApp.DockableFrameVisibilityChanged += new EventHandler<DockableFrameVisibilityChangedEventArgs>(DockPaneVisChange);

            // DocClosing and OnDocumentSaving are the before-counterparts of the closed and saved
            // handlers above. Revit raises them while the document is still open and not yet
            // written.
            uiApp.ControlledApplication.DocumentClosing += new EventHandler<DocumentClosingEventArgs>(DocClosing);

            // DocumentSaving fires before a plain Save; Save As raises its own before-event, which
            // is not hooked here.
            uiApp.ControlledApplication.DocumentSaving += new EventHandler<DocumentSavingEventArgs>(OnDocumentSaving);

            // AppInit runs once Revit has finished its own startup, which is after this method has
            // returned. Work that needs a fully initialized session cannot be done in this method
            // and has to wait for that event.
            uiApp.ControlledApplication.ApplicationInitialized += new EventHandler<ApplicationInitializedEventArgs>(AppInit);

            // Both setup helpers run before any ribbon item exists, and neither is wrapped in a
            // try block. An exception from either leaves OnStartup before the tab is created.
            InitDataAccessLayerServices();

            RegisterGarbeRenPanels(uiApp);

            // Every PushButtonData below names this DLL as the assembly that holds its command
            // class, and Revit finds that class by the full type-name string. Renaming or moving a
            // command class therefore means updating its string here as well.
            string exeConfigPath = Assembly.GetExecutingAssembly().Location;

            // Project tab resource pulldown
            var helpUrl = new ContextualHelp(ContextualHelpType.Url, "https://help.vendor.example/garberen/");
            // Every later CreateRibbonPanel call passes this same tab name, so it must match
            // exactly. Panels appear in creation order: the first panel, Utilities, Auto
            // Dimension, Option, Label, Solve, Master Set Tools, Detail Management, then any of
            // Remote, Beta or New Version.
            uiApp.CreateRibbonTab("GarbeRen");
            // This first panel receives, in order, the Resources pulldown, the Cloud Model
            // pulldown, Settings and Options Palette.
            var item = uiApp.CreateRibbonPanel("GarbeRen", "GarbeRen");
            PulldownButtonData pbResourcesRoot = new PulldownButtonData("Resources", "Resources");
            // AddItem returns a RibbonItem, and the 'as' cast gives the PulldownButton needed to
            // add sub-buttons. The pulldown's own LargeImage is the icon shown on the panel.
            var pbResourcesRibbon = item.AddItem(pbResourcesRoot) as PulldownButton;
            pbResourcesRibbon.ToolTip = "Opens the resources tab for information about GarbeRen and other Northwind products";
            // GetEmbeddedImage is given manifest resource names, spaces included. Each string must
            // match the embedded file's resource name exactly, so renaming an image file means
            // updating every string that refers to it.
            pbResourcesRibbon.LargeImage = GetEmbeddedImage("GarbeRen.Revit.SST-32.png");
            // All fourteen Resources entries, from Manage License to Upgrade Projects, share
            // UpgradeProjectsAvailability. Changing that class's rule enables or disables the
            // whole menu at once.
            PushButtonData pbLicense = new PushButtonData("ManageLicense", "Manage License...", exeConfigPath, "GarbeRen.Revit.Commands.AboutGarbeRen");
            pbLicense.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbLicenseButton = pbResourcesRibbon.AddPushButton(pbLicense);
            // Like every entry in this menu, only LargeImage is set, and it is given the _16
            // resource.
            pbLicenseButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Manage License_16.png");
            PushButtonData pbSupport = new PushButtonData("EmailSupport", "Email Support", exeConfigPath, "GarbeRen.Revit.Commands.EmailGarbeRen");
            pbSupport.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbSupportButton = pbResourcesRibbon.AddPushButton(pbSupport);
            pbSupportButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Email Support_16.png");
            // The three separators split the menu into four groups: license and support, then
            // release notes through marketplace, then the five software entries, then Upgrade
            // Projects on its own.
            pbResourcesRibbon.AddSeparator();
            PushButtonData pbReleaseNotes = new PushButtonData("ReleaseNotes", "Release Notes", exeConfigPath, "GarbeRen.Revit.Commands.ReleaseNotesGarbeRen");
            pbReleaseNotes.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbReleaseNotesButton = pbResourcesRibbon.AddPushButton(pbReleaseNotes);
            pbReleaseNotesButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Release Notes_16.png");
            // The Downloads resource image is reused later for the Download XML entry in the Cloud
            // Model menu.
            PushButtonData pbDownload = new PushButtonData("Downloads", "Downloads", exeConfigPath, "GarbeRen.Revit.Commands.DownloadsGarbeRen");
            pbDownload.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbDownloadButton = pbResourcesRibbon.AddPushButton(pbDownload);
            pbDownloadButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Downloads_16.png");
            PushButtonData pbVideo = new PushButtonData("Videos", "Videos", exeConfigPath, "GarbeRen.Revit.Commands.VideosGarbeRen");
            pbVideo.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbVideoButton = pbResourcesRibbon.AddPushButton(pbVideo);
            pbVideoButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Videos_16.png");
            PushButtonData pbTraining = new PushButtonData("Training", "Training", exeConfigPath, "GarbeRen.Revit.Commands.TrainingGarbeRen");
            pbTraining.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbTrainingButton = pbResourcesRibbon.AddPushButton(pbTraining);
            pbTrainingButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Training_16.png");
            PushButtonData pbDocumentation = new PushButtonData("Documentation", "Documentation", exeConfigPath, "GarbeRen.Revit.Commands.DocumentationGarbeRen");
            pbDocumentation.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbDocumentationButton = pbResourcesRibbon.AddPushButton(pbDocumentation);
            pbDocumentationButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Documentation_16.png");
            PushButtonData pbMarketPlace = new PushButtonData("Marketplace", "Marketplace", exeConfigPath, "GarbeRen.Revit.Commands.MarketPlaceGarbeRen");
            pbMarketPlace.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbButtonMarketPlace = pbResourcesRibbon.AddPushButton(pbMarketPlace);
            pbButtonMarketPlace.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Marketplace_16.png");
            pbResourcesRibbon.AddSeparator();
            PushButtonData pbBuilder = new PushButtonData("BuilderSoftware", "Builder Software", exeConfigPath, "GarbeRen.Revit.Commands.BuildersSoftwareGarbeRen");
            pbBuilder.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbButtonBuilder = pbResourcesRibbon.AddPushButton(pbBuilder);
            // The five software entries all reuse the same SST-16 image, so only their caption,
            // tooltip and command class tell them apart.
            pbButtonBuilder.LargeImage = GetEmbeddedImage("GarbeRen.Revit.SST-16.png");
            PushButtonData pbOutdoor = new PushButtonData("OutdoorLivingSoftware", "Outdoor Living Software", exeConfigPath, "GarbeRen.Revit.Commands.OutdoorLivingSoftwareGarbeRen");
            pbOutdoor.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbButtonOutdoor = pbResourcesRibbon.AddPushButton(pbOutdoor);
            pbButtonOutdoor.LargeImage = GetEmbeddedImage("GarbeRen.Revit.SST-16.png");
            PushButtonData pbComponent = new PushButtonData("ComponentManufacturerSoftware", "Component Manufacturer Software", exeConfigPath, "GarbeRen.Revit.Commands.ComponentManufacturerSoftwareGarbeRen");
            pbComponent.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbButtonComponent = pbResourcesRibbon.AddPushButton(pbComponent);
            pbButtonComponent.LargeImage = GetEmbeddedImage("GarbeRen.Revit.SST-16.png");
            PushButtonData pbLabor = new PushButtonData("LBMSoftware", "LBM Software", exeConfigPath, "GarbeRen.Revit.Commands.LBMSoftwareGarbeRen");
            pbLabor.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbButtonLaborSoftware = pbResourcesRibbon.AddPushButton(pbLabor);
            pbButtonLaborSoftware.LargeImage = GetEmbeddedImage("GarbeRen.Revit.SST-16.png");
            PushButtonData pbSpecification = new PushButtonData("SpecificationSoftware", "Specification Software", exeConfigPath, "GarbeRen.Revit.Commands.SpecificationSoftwareGarbeRen");
            pbSpecification.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbButtonSpecification = pbResourcesRibbon.AddPushButton(pbSpecification);
            pbButtonSpecification.LargeImage = GetEmbeddedImage("GarbeRen.Revit.SST-16.png");
            pbResourcesRibbon.AddSeparator();
            // Upgrade Projects comes after the last separator, so it sits alone at the bottom of
            // the Resources menu.
            PushButtonData pbUpgrade = new PushButtonData("UpgradeProjects", "Upgrade Projects", exeConfigPath, "GarbeRen.Revit.Commands.UpgradeProjects");
            pbUpgrade.AvailabilityClassName = "GarbeRen.Revit.Commands.UpgradeProjectsAvailability";
            var pbUpgradeRibbon = pbResourcesRibbon.AddPushButton(pbUpgrade);
            pbUpgradeRibbon.LargeImage = GetEmbeddedImage("GarbeRen.Revit.GarbeRen_16.png");

            // Cloud model settings pulldown
            PulldownButtonData pd1Cloud = new PulldownButtonData("Cloud Model Group", "Cloud \r\nModel");
            // The \r\n in the caption breaks the pulldown label onto two lines on the large
            // button. The same trick is used for the Options Palette, Scope Box, Auto Dim Settings
            // and Auto Place Ext Dims captions below.
            var pbCloudModel = item.AddItem(pd1Cloud) as PulldownButton;
            pbCloudModel.LargeImage = GetEmbeddedImage("GarbeRen.Revit.clouds-32.png");
            // The single helpUrl object is attached to most buttons, so F1 over any of them opens
            // the same help page. The Resources and Rule Tools entries are not given it.
            pbCloudModel.SetContextualHelp(helpUrl);
            pbCloudModel.ToolTip = "Access cloud mode features and settings.";

            // The four cloud entries are fully configured first and added to the pulldown only at
            // the end of this block.
            PushButtonData pb1aCloud = new PushButtonData("Cloud Model Settings", "Settings", exeConfigPath, "GarbeRen.Revit.Commands.EditCloudModelSettings");
            // Settings has its own CloudModelSettingsAvailability. Upload, Download XML and Upload
            // XML all share CloudModelUploadAvailability, so those three follow one rule.
            pb1aCloud.AvailabilityClassName = "GarbeRen.Revit.Commands.CloudModelSettingsAvailability";
            pb1aCloud.LargeImage = GetEmbeddedImage("GarbeRen.Revit.clouds-16.png");
            pb1aCloud.SetContextualHelp(helpUrl);
            pb1aCloud.ToolTip = "Opens the cloud model settings dialog.";

            PushButtonData pb1cloud = new PushButtonData("Cloud Upload", "Upload", exeConfigPath, "GarbeRen.Revit.Commands.UploadCloudModel");
            pb1cloud.AvailabilityClassName = "GarbeRen.Revit.Commands.CloudModelUploadAvailability";
            pb1cloud.LargeImage = GetEmbeddedImage("GarbeRen.Revit.clouds-16.png");
            pb1cloud.SetContextualHelp(helpUrl);
            pb1cloud.ToolTip = "Click this button to initiate the upload process.";

            PushButtonData pbDownloadXmlRibbon = new PushButtonData("Download File", "Download XML", exeConfigPath, "GarbeRen.Revit.Commands.DownloadXmlFiles");
            pbDownloadXmlRibbon.AvailabilityClassName = "GarbeRen.Revit.Commands.CloudModelUploadAvailability";
            pbDownloadXmlRibbon.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Downloads_16.png");
            pbDownloadXmlRibbon.SetContextualHelp(helpUrl);
            pbDownloadXmlRibbon.ToolTip = "Click this button to download the files selected in the File Transfer Selection of the Autodesk Docs tab in the GarbeRen settings.";

            PushButtonData pbUploadXmlRibbon = new PushButtonData("Upload File", "Upload XML", exeConfigPath, "GarbeRen.Revit.Commands.UploadXmlFiles");
            pbUploadXmlRibbon.AvailabilityClassName = "GarbeRen.Revit.Commands.CloudModelUploadAvailability";
            pbUploadXmlRibbon.LargeImage = GetEmbeddedImage("GarbeRen.Revit.UploadCloud-16.png");
            pbUploadXmlRibbon.SetContextualHelp(helpUrl);
            pbUploadXmlRibbon.ToolTip = "Click this button to upload the files selected in the File Transfer Selection of the Autodesk Docs tab in the GarbeRen settings.";

            // The order of these AddPushButton calls is the menu order: Settings, Upload, Download
            // XML, Upload XML.
            pbCloudModel.AddPushButton(pb1aCloud);
            pbCloudModel.AddPushButton(pb1cloud);
            pbCloudModel.AddPushButton(pbDownloadXmlRibbon);
            pbCloudModel.AddPushButton(pbUploadXmlRibbon);

            // Settings and options palette buttons
            PushButtonData pb2 = new PushButtonData("Settings", "Settings", exeConfigPath, "GarbeRen.Revit.Commands.EditSettings");
            // Settings, Auto Dim Settings, Master Set Settings and Detail Settings all use
            // SettingsAvailability, so the four settings dialogs are enabled under the same rule.
            pb2.AvailabilityClassName = "GarbeRen.Revit.Commands.SettingsAvailability";
            // A standalone button added with AddItem is drawn large from LargeImage. Image is the
            // small form used where Revit shows the button small.
            pb2.Image = GetEmbeddedImage("GarbeRen.Revit.Settings_16.png");
            pb2.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Settings_32.png");
            pb2.SetContextualHelp(helpUrl);
            pb2.ToolTip = "Opens the GarbeRen settings dialog.";
            item.AddItem(pb2);
            PushButtonData pb3 = new PushButtonData("Options Palette", "Options\r\nPalette", exeConfigPath, "GarbeRen.Revit.Commands.EditOptions");
            // Options Palette uses GarbeRenAvailability, the general availability class that many
            // utility, option, solve, master-set and detail buttons below also use.
            pb3.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb3.Image = GetEmbeddedImage("GarbeRen.Revit.Multiple Choice_16.png");
            pb3.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Multiple Choice_32.png");
            pb3.SetContextualHelp(helpUrl);
            pb3.ToolTip = "Opens the options palette.";
            item.AddItem(pb3);

            //New Ribbon Panel
            var item2 = uiApp.CreateRibbonPanel("GarbeRen", "Utilities");

            // section view marker and align buttons
            PushButtonData pb22 = new PushButtonData("Elevation Assistant", "Elevation Assistant", exeConfigPath, "GarbeRen.Revit.Commands.ElevationAssistant");
            // Elevation Assistant is created first but ends up as the bottom item of the first
            // Utilities stack.
            pb22.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb22.Image = GetEmbeddedImage("GarbeRen.Revit.marker-16.png");
            pb22.LargeImage = GetEmbeddedImage("GarbeRen.Revit.marker-32.png");
            pb22.SetContextualHelp(helpUrl);
            pb22.ToolTip = "Opens the Section/Elevation View Marker dialog to assist with annotating Section/Elevation Views.";

            // Select by Scope Box button
            PushButtonData pb4 = new PushButtonData("Select Objects by Scope Box", "Scope Box Select", exeConfigPath, "GarbeRen.Revit.Commands.SelectObjectsByScopeBox");
            // Scope Box Select is not added on its own; it becomes the top of the second Utilities
            // stack, with Link Manager and the Rule Tools pulldown.
            pb4.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb4.Image = GetEmbeddedImage("GarbeRen.Revit.select-none-16.png");
            pb4.LargeImage = GetEmbeddedImage("GarbeRen.Revit.select-none-32.png");
            pb4.SetContextualHelp(helpUrl);
            pb4.ToolTip = "Selects all objects within scope box limits.";

            // set ref plane scope box button
            PushButtonData pb5 = new PushButtonData("Set Reference Plane Scope Box", "Set Ref Plane Scope Box", exeConfigPath, "GarbeRen.Revit.Commands.SetRefPlaneScopeBox");
            // Set Ref Plane Scope Box forms the middle of the first stack, between Select Not
            // Associated and Elevation Assistant.
            pb5.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb5.Image = GetEmbeddedImage("GarbeRen.Revit.Ref Plane Scope Box_16.png");
            pb5.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Ref Plane Scope Box_32.png");
            pb5.SetContextualHelp(helpUrl);
            pb5.ToolTip = "Assigns a scope box to selected reference plane.";

            PushButtonData pb11 = new PushButtonData("Select Not Associated", "Select <not associated>", exeConfigPath, "GarbeRen.Revit.Commands.SelectNotAssociated");
            pb11.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb11.Image = GetEmbeddedImage("GarbeRen.Revit.select-all-16.png");
            pb11.LargeImage = GetEmbeddedImage("GarbeRen.Revit.select-all-32.png");
            pb11.SetContextualHelp(helpUrl);
            pb11.ToolTip = "Selects all Face Based families and Model Lines with a <non associated> workplane. This tool is useful in identifying project elements that will be restricted to movement along their sketch plane for Scope Box options. It is recommended to associate these elements to a selectable object.";

            // AddStackedItems puts two or three items in one column, drawn with their small Image.
            // The argument order sets top to bottom, so Select Not Associated is on top even
            // though it was created after the other two.
            item2.AddStackedItems(pb11, pb5, pb22);

            // find and replace button
            PushButtonData pb7 = new PushButtonData("Find and Replace Option Rule", "Find & Replace", exeConfigPath, "GarbeRen.Revit.Commands.FindAndReplaceOptionRule");
            pb7.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb7.Image = GetEmbeddedImage("GarbeRen.Revit.find-and-replace_16.png");
            pb7.LargeImage = GetEmbeddedImage("GarbeRen.Revit.find-and-replace_32.png");
            pb7.SetContextualHelp(helpUrl);
            pb7.ToolTip = "Finds and replaces text within all project option rules.";

            // Link Manager button
            PushButtonData pb8 = new PushButtonData("Link Manager", "Link Manager", exeConfigPath, "GarbeRen.Revit.Commands.LinkManager");
            // Link Manager is the only Utilities button gated by ManageLinkPathsAvailability.
            pb8.AvailabilityClassName = "GarbeRen.Revit.Commands.ManageLinkPathsAvailability";
            pb8.Image = GetEmbeddedImage("GarbeRen.Revit.link-16.png");
            pb8.LargeImage = GetEmbeddedImage("GarbeRen.Revit.link-32.png");
            pb8.SetContextualHelp(helpUrl);
            pb8.ToolTip = "Opens the Link Manager utility that provides useful tools for managing link visibility inside project views and for repathing any Revit or CAD links that may be missing or must be relocated.";

            // Copy Tools button group
            PulldownButtonData pb10 = new PulldownButtonData("Copy Tools", "Rule Tools");
            // AddStackedItems returns the created items in argument order, so index 2 is the Rule
            // Tools pulldown. If the arguments were reordered without changing this index, the
            // cast would throw or pick up the wrong item.
            var pullDownItems3 = item2.AddStackedItems(pb4, pb8, pb10);
            var bDropDown3 = (PulldownButton)pullDownItems3[2];
            // A pulldown in a stack is drawn with its small Image, so only Image is assigned here.
            bDropDown3.Image = GetEmbeddedImage("GarbeRen.Revit.Settings_16.png");
            bDropDown3.ToolTip = "A collection of tools to provide greater control in managing GarbeRen rules when copying content or grooming content.";

            // Copy With Rules
            PushButtonData pb14aCopyTools = new PushButtonData("Copy With Rules", "Copy With Rules", exeConfigPath, "GarbeRen.Revit.Commands.CopyWithRules");
            // Each Rule Tools entry gets its availability class on the PushButton that
            // AddPushButton returns. All four entries share CopyToolsAvailability.
            var pb14aButton = bDropDown3.AddPushButton(pb14aCopyTools);
            pb14aButton.ToolTip = "Copies selected elements while retaining the originally applied rules.";
            pb14aButton.AvailabilityClassName = "GarbeRen.Revit.Commands.CopyToolsAvailability";

            // Copy Without Rules
            PushButtonData pb15CopyTools = new PushButtonData("Copy Without Rules", "Copy Without Rules", exeConfigPath, "GarbeRen.Revit.Commands.CopyWithOutRules");
            var pb15Button = bDropDown3.AddPushButton(pb15CopyTools);
            pb15Button.ToolTip = "Copies selected elements while removing the originally applied rules.";
            pb15Button.AvailabilityClassName = "GarbeRen.Revit.Commands.CopyToolsAvailability";

            // Remove Rules
            PushButtonData pb16CopyTools = new PushButtonData("Remove Rules", "Remove Rules", exeConfigPath, "GarbeRen.Revit.Commands.RemoveRules");
            var pb16Button = bDropDown3.AddPushButton(pb16CopyTools);
            pb16Button.ToolTip = "Removes any existing rules from the selection.";
            pb16Button.AvailabilityClassName = "GarbeRen.Revit.Commands.CopyToolsAvailability";

            // Match Rules
            PushButtonData pb13aCopyTools = new PushButtonData("Match Rules", "Match Rules", exeConfigPath, "GarbeRen.Revit.Commands.MatchRules");
            // Match Rules is added last, so it is the fourth entry under Copy With Rules, Copy
            // Without Rules and Remove Rules.
            var pb13aButton = bDropDown3.AddPushButton(pb13aCopyTools);
            pb13aButton.ToolTip = "Matches existing rules from one selected element to other selected elements. Rules can only be matched to elements within the same category.";
            pb13aButton.AvailabilityClassName = "GarbeRen.Revit.Commands.CopyToolsAvailability";

            // RdoConverterLicensed, settled in the license block above, decides the layout. When
            // it is true, Find & Replace and RDO Converter share a two-item stack. When it is
            // false, Find & Replace is added alone as a large button and the converter button is
            // never created.
            if (RdoConverterLicensed)
            {
                PushButtonData pb9 = new PushButtonData("Convert RDO to GarbeRen", "RDO Converter", exeConfigPath, "GarbeRen.Revit.Commands.ConvertRdoToGarbeRen");
                // The converter has its own RdoConverterAvailability, so even when it is licensed,
                // the button can still be disabled by that class's rule.
                pb9.AvailabilityClassName = "GarbeRen.Revit.Commands.RdoConverterAvailability";
                pb9.Image = GetEmbeddedImage("GarbeRen.Revit.Settings_16.png");
                pb9.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Settings_32.png");
                pb9.SetContextualHelp(helpUrl);
                pb9.ToolTip = "Converts a Revit Design Option (RDO) into a GarbeRen Scope Box Option.";
                item2.AddStackedItems(pb7, pb9);
            }
            else
            {
                // Only this branch shows Find & Replace as a large button, using its _32 image.
                item2.AddItem(pb7);
            }

            // Panel 3
            // AUTO DIMENSION
            var item3 = uiApp.CreateRibbonPanel("GarbeRen", "Auto Dimension");

            // AutoDim Settings Button
            PushButtonData pb18Dim = new PushButtonData("Auto Dimension Settings", "Auto Dim\r\nSettings", exeConfigPath, "GarbeRen.Revit.Commands.EditAutoDimSettings");
            // Auto Dim Settings uses SettingsAvailability. Ext Opening has its own class, and the
            // two interior buttons use the general class.
            pb18Dim.AvailabilityClassName = "GarbeRen.Revit.Commands.SettingsAvailability";
            pb18Dim.Image = GetEmbeddedImage("GarbeRen.Revit.Settings_16.png");
            pb18Dim.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Settings_32.png");
            pb18Dim.SetContextualHelp(helpUrl);
            pb18Dim.ToolTip = "Opens the auto dimension settings dialog.";

            // exterior opening auto dimsion Button
            PushButtonData pb18aDim = new PushButtonData("Exterior Opening Auto Dimension", "Ext Opening", exeConfigPath, "GarbeRen.Revit.Commands.AddEditExtOpeningAutoDim");
            pb18aDim.AvailabilityClassName = "GarbeRen.Revit.Commands.ExtOpeningAutoDimAvailability";
            pb18aDim.Image = GetEmbeddedImage("GarbeRen.Revit.closed-window-16.png");
            pb18aDim.LargeImage = GetEmbeddedImage("GarbeRen.Revit.closed-window-32.png");
            pb18aDim.SetContextualHelp(helpUrl);
            pb18aDim.ToolTip = "Assigns exterior opening auto dimensions to selected openings.";

            // interior auto dimension line Button
            PushButtonData pb10Dim = new PushButtonData("Interior Auto Dimesnion", "Int Dimension", exeConfigPath, "GarbeRen.Revit.Commands.AddEditInteriorAutoDimension");
            pb10Dim.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb10Dim.Image = GetEmbeddedImage("GarbeRen.Revit.grip-lines-dashed-16.png");
            pb10Dim.LargeImage = GetEmbeddedImage("GarbeRen.Revit.grip-lines-dashed-32.png");
            pb10Dim.SetContextualHelp(helpUrl);
            pb10Dim.ToolTip = "Assigns interior auto dimension data to detail lines.";

            // interior auto dimension wall override line button
            PushButtonData pb16BDim = new PushButtonData("Interior Auto Dimesnion Wall Override", "Int Wall Override", exeConfigPath, "GarbeRen.Revit.Commands.AddEditIntAutoDimWallOverride");
            pb16BDim.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb16BDim.Image = GetEmbeddedImage("GarbeRen.Revit.tune-16.png");
            pb16BDim.LargeImage = GetEmbeddedImage("GarbeRen.Revit.tune-32.png");
            pb16BDim.SetContextualHelp(helpUrl);
            pb16BDim.ToolTip = "Assigns interior auto dimension wall override to selected walls.";

            // auto place exterior dims Button
            PushButtonData pb20aDim = new PushButtonData("Auto Place Exterior AutoDim", "Auto Place\r\nExt Dims", exeConfigPath, "GarbeRen.Revit.Commands.AutoPlaceExtAutoDims");
            // Auto Place Ext Dims has a dedicated availability class and is added only after the
            // slide-out marker below.
            pb20aDim.AvailabilityClassName = "GarbeRen.Revit.Commands.AutoPlaceExtAutoDimAvailability";
            pb20aDim.Image = GetEmbeddedImage("GarbeRen.Revit.dim-lines-16.png");
            pb20aDim.LargeImage = GetEmbeddedImage("GarbeRen.Revit.dim-lines-32.png");
            pb20aDim.SetContextualHelp(helpUrl);
            pb20aDim.ToolTip = "Automatically places exterior AutoDim(GarbeRen) annotations at wall corners, T-connections, and openings.";

            // Panel
            item3.AddItem(pb18Dim);
            // Ext Opening, Int Dimension and Int Wall Override share one column, to the right of
            // the large Auto Dim Settings button.
            item3.AddStackedItems(pb18aDim, pb10Dim, pb16BDim);
            // AddSlideOut marks where the panel's expandable area begins. Every item added to this
            // panel after it, here only Auto Place Ext Dims, stays hidden until the user expands
            // the panel.
            item3.AddSlideOut();
            item3.AddItem(pb20aDim);

            //   OPTION
            //New Ribbon Panel
            var item4 = uiApp.CreateRibbonPanel("GarbeRen", "Option");

            // Panel 4

            // Scope Box Button
            PushButtonData pb6 = new PushButtonData("Scope Box Option", "Scope\r\nBox", exeConfigPath, "GarbeRen.Revit.Commands.AddEditScopeBoxOption");
            // Scope Box is the only large standalone button on the Option panel. It is followed by
            // the Property and Object pulldowns and two three-item stacks.
            pb6.AvailabilityClassName = "GarbeRen.Revit.Commands.ScopeBoxOptionAvailability";
            pb6.Image = GetEmbeddedImage("GarbeRen.Revit.Group Objects_16.png");
            pb6.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Group Objects_32.png");
            pb6.SetContextualHelp(helpUrl);
            pb6.ToolTip = "Assigns scope box option conditions to selected scope box.";

            // Panel Option
            item4.AddItem(pb6);

            // Property PullDown Button
            PulldownButtonData pb21Option = new PulldownButtonData("Property Option", "Property");
            // Five entries are added to this pulldown in order: Property, Active View, Project
            // Information, Batch and Linked File.
            var pullDownItems4 = item4.AddItem(pb21Option) as PulldownButton;
            pullDownItems4.ToolTip = "A collection of tools to assign property option conditions to objects, views, and project information.";
            pullDownItems4.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Edit Property_32.png");

            // Property Button
            PushButtonData pb10Option = new PushButtonData("Property Option", "Property", exeConfigPath, "GarbeRen.Revit.Commands.AddEditPropertyOption");
            var pb10Option1 = pullDownItems4.AddPushButton(pb10Option);
            // The property, active view and project information entries share
            // PropertyOptionAvailability. Batch and Linked File use GarbeRenAvailability instead.
            pb10Option1.AvailabilityClassName = "GarbeRen.Revit.Commands.PropertyOptionAvailability";
            pb10Option1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Edit Property_16.png");
            pb10Option1.ToolTip = "Assigns property option conditions to selected objects.";
            pb10Option1.SetContextualHelp(helpUrl);

            // Active View Property Button
            PushButtonData pb10aOption = new PushButtonData("Active View Property Option", "Active View", exeConfigPath, "GarbeRen.Revit.Commands.AddEditActiveViewPropertyOption");
            var pb10aOption1 = pullDownItems4.AddPushButton(pb10aOption);
            pb10aOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.PropertyOptionAvailability";
            pb10aOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Edit Property_16.png");
            pb10aOption1.ToolTip = "Assigns property option conditions to the active view.";
            pb10aOption1.SetContextualHelp(helpUrl);

            // Project Information Property Button
            PushButtonData pb10iaOption = new PushButtonData("Project Information Property Option", "Project Information", exeConfigPath, "GarbeRen.Revit.Commands.AddEditProjectInfoPropertyOption");
            var pb10iaOption1 = pullDownItems4.AddPushButton(pb10iaOption);
            pb10iaOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.PropertyOptionAvailability";
            pb10iaOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Edit Property_16.png");
            pb10iaOption1.ToolTip = "Assigns property option conditions to project information.";
            pb10iaOption1.SetContextualHelp(helpUrl);

            // Streamlined Batch Options Browser Button
            PushButtonData pb24aOption = new PushButtonData("Batch Options", "Batch", exeConfigPath, "GarbeRen.Revit.Commands.BatchOptionBrowser");
            var pb24aOption1 = pullDownItems4.AddPushButton(pb24aOption);
            pb24aOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb24aOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Edit Property_16.png");
            pb24aOption1.ToolTip = "Opens the batch option browser dialog.";
            pb24aOption1.SetContextualHelp(helpUrl);

            // Linked File Option Button
            PushButtonData pb25aOption = new PushButtonData("Linked File Option", "Linked File", exeConfigPath, "GarbeRen.Revit.Commands.LinkedFileOptionDialog");
            var pb25aOption1 = pullDownItems4.AddPushButton(pb25aOption);
            pb25aOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb25aOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Edit Property_16.png");
            pb25aOption1.ToolTip = "Assigns Linked File option conditions to project links to alter their file paths when solving.";
            pb25aOption1.SetContextualHelp(helpUrl);

            PulldownButtonData pb7Option = new PulldownButtonData("Object Option", "Object");
            // The Object pulldown holds two entries, Object and Active View. Both use
            // ObjectOptionAvailability and differ only in command class and tooltip.
            var pullDownItems6 = item4.AddItem(pb7Option) as PulldownButton;
            pullDownItems6.ToolTip = "A collection of tools to assign object option conditions to objects.";
            pullDownItems6.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Puzzle_32.png");

            // Object Button
            PushButtonData pb8Option = new PushButtonData("Object Option", "Object", exeConfigPath, "GarbeRen.Revit.Commands.AddEditObjectOption");
            var pb8Option2 = pullDownItems6.AddPushButton(pb8Option);
            pb8Option2.AvailabilityClassName = "GarbeRen.Revit.Commands.ObjectOptionAvailability";
            pb8Option2.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Puzzle_16.png");
            pb8Option2.ToolTip = "Assigns object option conditions to selected objects.";
            pb8Option2.SetContextualHelp(helpUrl);

            // Active View Object Button
            PushButtonData pb8aOption = new PushButtonData("Active View Object Option", "Active View", exeConfigPath, "GarbeRen.Revit.Commands.AddEditActiveViewObjectOption");
            var pb8aOption1 = pullDownItems6.AddPushButton(pb8aOption);
            pb8aOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.ObjectOptionAvailability";
            pb8aOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Puzzle_16.png");
            pb8aOption1.ToolTip = "Assigns object option conditions to the active view.";
            pb8aOption1.SetContextualHelp(helpUrl);

            // Text Option Button
            PushButtonData pb30Option = new PushButtonData("Text Option", "Text", exeConfigPath, "GarbeRen.Revit.Commands.AddEditTextOption");
            // Text, Transform and Option Assistant are built as standalone data but end up as one
            // stack, so the panel shows their small Image. Text and Transform each have a
            // dedicated availability class, while Option Assistant uses the general one.
            pb30Option.AvailabilityClassName = "GarbeRen.Revit.Commands.TextOptionAvailability";
            pb30Option.Image = GetEmbeddedImage("GarbeRen.Revit.Generic Text_16.png");
            pb30Option.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Generic Text_32.png");
            pb30Option.SetContextualHelp(helpUrl);
            pb30Option.ToolTip = "Assigns text option conditions to selected text notes.";

            // Transform Option Button
            PushButtonData pb27Option = new PushButtonData("Transform Option", "Transform", exeConfigPath, "GarbeRen.Revit.Commands.AddEditTransformOption");
            pb27Option.AvailabilityClassName = "GarbeRen.Revit.Commands.TransformOptionAvailability";
            pb27Option.Image = GetEmbeddedImage("GarbeRen.Revit.One Way Transition_16.png");
            pb27Option.LargeImage = GetEmbeddedImage("GarbeRen.Revit.One Way Transition_32.png");
            pb27Option.SetContextualHelp(helpUrl);
            pb27Option.ToolTip = "Assigns transform option conditions (move, rotate, mirror) to selected objects.";

            // Option Assistant Button
            PushButtonData pb27aOption = new PushButtonData("Option Assistant", "Option Assistant", exeConfigPath, "GarbeRen.Revit.Commands.CreateMasterProjectFromBaseplan");
            // Option Assistant runs the CreateMasterProjectFromBaseplan class, so searching for
            // the caption will not find the command class, and the reverse.
            pb27aOption.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb27aOption.Image = GetEmbeddedImage("GarbeRen.Revit.stacked-blocks-16.png");
            pb27aOption.LargeImage = GetEmbeddedImage("GarbeRen.Revit.stacked-blocks-32.png");
            pb27aOption.SetContextualHelp(helpUrl);
            pb27aOption.ToolTip = "Creates a master project village from a baseplan. Copies geometry into quadrant slots with scope boxes, reference planes, and option logic.";

            item4.AddStackedItems(pb30Option, pb27Option, pb27aOption);

            // Workset Options
            PushButtonData pb29Option = new PushButtonData("Workset Options", "Workset", exeConfigPath, "GarbeRen.Revit.Commands.WorksetOptions");
            // Workset, Global Parameter and Option Browser all use the general availability class
            // and form the last stack of the Option panel.
            pb29Option.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb29Option.Image = GetEmbeddedImage("GarbeRen.Revit.Edit Property_16.png");
            pb29Option.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Edit Property_32.png");
            pb29Option.SetContextualHelp(helpUrl);
            pb29Option.ToolTip = "Assigns workset option conditions to existing worksets.";

            // Global Parameter Option Button
            PushButtonData pb32Option = new PushButtonData("Global Parameter Options", "Global Parameter", exeConfigPath, "GarbeRen.Revit.Commands.GlobalParameterOptions");
            pb32Option.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb32Option.Image = GetEmbeddedImage("GarbeRen.Revit.hashtag-16.png");
            pb32Option.LargeImage = GetEmbeddedImage("GarbeRen.Revit.hashtag-32.png");
            pb32Option.SetContextualHelp(helpUrl);
            pb32Option.ToolTip = "Assigns global paramater option conditions to existing global parameters.";

            // Streamlined Option Set Browser Button
            PushButtonData pb24Option = new PushButtonData("Option Browser", "Option Browser", exeConfigPath, "GarbeRen.Revit.Commands.OptionBrowser");
            pb24Option.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb24Option.Image = GetEmbeddedImage("GarbeRen.Revit.Browse_16.png");
            pb24Option.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Browse_32.png");
            pb24Option.SetContextualHelp(helpUrl);
            pb24Option.ToolTip = "Opens the option browser dialog.";

            item4.AddStackedItems(pb29Option, pb32Option, pb24Option);

            //Label Option Ribbon Panel
            var item5 = uiApp.CreateRibbonPanel("GarbeRen", "Label");

            // Off PullDown Button
            PulldownButtonData psOption = new PulldownButtonData("Delete All Option Labels", "Off");
            // The Off and On pulldowns are filled in pairs below. Each Add entry goes into
            // pulldown2Option and its matching Delete entry into pulldownOption, so both menus
            // list label types in the same order.
            var pulldownOption = item5.AddItem(psOption) as PulldownButton;
            pulldownOption.ToolTip = "A collection of tools to hide all option labels or specific types of option labels.";
            pulldownOption.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Minus Math_32.png");

            // Off Button (delete all option labels)
            PushButtonData pb10SaOption = new PushButtonData("Delete All Option Labels", "Off", exeConfigPath, "GarbeRen.Revit.Commands.DeleteAllOptionLabels");
            var pb10SaOption1 = pulldownOption.AddPushButton(pb10SaOption);
            // Most label entries on this panel use InPlaceOptionLabelsAvailability. The scope-box
            // pair and the exterior-dimension pair each use a different class.
            pb10SaOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb10SaOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Minus Math_16.png");
            pb10SaOption1.ToolTip = "Delete all option labels.";
            pb10SaOption1.SetContextualHelp(helpUrl);

            // On PullDown Button
            PulldownButtonData ps2Option = new PulldownButtonData("Add All Option Labels", "On");
            var pulldown2Option = item5.AddItem(ps2Option) as PulldownButton;
            pulldown2Option.ToolTip = "A collection of tools to show all option labels or specific types of option labels.";
            pulldown2Option.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Plus Math_32.png");

            // On Button
            PushButtonData pb10SbOption = new PushButtonData("Add All Option Labels", "On", exeConfigPath, "GarbeRen.Revit.Commands.AddAllOptionLabels");
            // Add All is the first entry of the On menu, and the type-specific Add entries follow
            // it in creation order.
            var pb10SbOption1 = pulldown2Option.AddPushButton(pb10SbOption);
            pb10SbOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb10SbOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Plus Math_16.png");
            pb10SbOption1.ToolTip = "Add all option labels.";
            pb10SbOption1.SetContextualHelp(helpUrl);

            // Object On Button
            PushButtonData pb10ObOption = new PushButtonData("Add Object Option Labels", "Object", exeConfigPath, "GarbeRen.Revit.Commands.AddObjectOptionLabels");
            var pb10ObOption1 = pulldown2Option.AddPushButton(pb10ObOption);
            pb10ObOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb10ObOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Puzzle_16.png");
            pb10ObOption1.ToolTip = "Add object option labels.";
            pb10ObOption1.SetContextualHelp(helpUrl);

            // Object Off Button
            PushButtonData pb11ObOption = new PushButtonData("Delete Object Option Labels", "Object", exeConfigPath, "GarbeRen.Revit.Commands.DeleteObjectOptionLabels");
            var pb11ObOption1 = pulldownOption.AddPushButton(pb11ObOption);
            pb11ObOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb11ObOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Puzzle_16.png");
            pb11ObOption1.ToolTip = "Delete object option labels.";
            pb11ObOption1.SetContextualHelp(helpUrl);

            // Property Information On Button
            PushButtonData pb10PaOption = new PushButtonData("Add Property Option Labels", "Property", exeConfigPath, "GarbeRen.Revit.Commands.AddPropertyOptionLabels");
            var pb10PaOption1 = pulldown2Option.AddPushButton(pb10PaOption);
            pb10PaOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb10PaOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Edit Property_16.png");
            pb10PaOption1.ToolTip = "Add property option labels.";
            pb10PaOption1.SetContextualHelp(helpUrl);

            // Property Off Button
            PushButtonData pb11aPaOption = new PushButtonData("Delete Property Option Labels", "Property", exeConfigPath, "GarbeRen.Revit.Commands.DeletePropertyOptionLabels");
            var pb11aPaOption1 = pulldownOption.AddPushButton(pb11aPaOption);
            pb11aPaOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb11aPaOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Edit Property_16.png");
            pb11aPaOption1.ToolTip = "Delete property option labels.";
            pb11aPaOption1.SetContextualHelp(helpUrl);

            // Text On Button
            PushButtonData pb10TaOption = new PushButtonData("Add Text Option Labels", "Text", exeConfigPath, "GarbeRen.Revit.Commands.AddTextOptionLabels");
            var pb10TaOption1 = pulldown2Option.AddPushButton(pb10TaOption);
            pb10TaOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb10TaOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Generic Text_16.png");
            pb10TaOption1.ToolTip = "Add text option labels.";
            pb10TaOption1.SetContextualHelp(helpUrl);

            // Text Off Button
            PushButtonData pb11bTaOption = new PushButtonData("Delete Text Option Labels", "Text", exeConfigPath, "GarbeRen.Revit.Commands.DeleteTextOptionLabels");
            var pb11bTaOption1 = pulldownOption.AddPushButton(pb11bTaOption);
            pb11bTaOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb11bTaOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Generic Text_16.png");
            pb11bTaOption1.ToolTip = "Delete text option labels.";
            pb11bTaOption1.SetContextualHelp(helpUrl);

            // Tansform On Button
            PushButtonData pb10TrnOption = new PushButtonData("Add Transform Option Labels", "Transform", exeConfigPath, "GarbeRen.Revit.Commands.AddTransformOptionLabels");
            var pb10TrnOption1 = pulldown2Option.AddPushButton(pb10TrnOption);
            pb10TrnOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb10TrnOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.One Way Transition_16.png");
            pb10TrnOption1.ToolTip = "Add transform option labels.";
            pb10TrnOption1.SetContextualHelp(helpUrl);

            // Tansform Off Button
            PushButtonData pb11cTrnOption = new PushButtonData("Delete Transform Option Labels", "Transform", exeConfigPath, "GarbeRen.Revit.Commands.DeleteTransformOptionLabels");
            var pb11cTrnOption1 = pulldownOption.AddPushButton(pb11cTrnOption);
            pb11cTrnOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb11cTrnOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.One Way Transition_16.png");
            pb11cTrnOption1.ToolTip = "Delete transform option labels.";
            pb11cTrnOption1.SetContextualHelp(helpUrl);

            // Scope Box On Button
            PushButtonData pb10SbxOption = new PushButtonData("Add Scope Box Option Labels", "Scope Box", exeConfigPath, "GarbeRen.Revit.Commands.AddScopeBoxOptionLabels");
            var pb10SbxOption1 = pulldown2Option.AddPushButton(pb10SbxOption);
            // Both scope-box label entries use DisplaceOptionLabelsAvailability, unlike the label
            // entries around them.
            pb10SbxOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.DisplaceOptionLabelsAvailability";
            pb10SbxOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Group Objects_16.png");
            pb10SbxOption1.ToolTip = "Add scope box option labels.";
            pb10SbxOption1.SetContextualHelp(helpUrl);

            // Scope Box Off Button
            PushButtonData pb11dSbxOption = new PushButtonData("Delete Scope Box Option Labels", "Scope Box", exeConfigPath, "GarbeRen.Revit.Commands.DeleteScopeBoxOptionLabels");
            var pb11dSbxOption1 = pulldownOption.AddPushButton(pb11dSbxOption);
            pb11dSbxOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.DisplaceOptionLabelsAvailability";
            pb11dSbxOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Group Objects_16.png");
            pb11dSbxOption1.ToolTip = "Delete scope box option labels.";
            pb11dSbxOption1.SetContextualHelp(helpUrl);

            // Exterior Opening On Button
            PushButtonData pb7aOption = new PushButtonData("Add Exterior Opening Auto Dim Labels", "Ext Opening", exeConfigPath, "GarbeRen.Revit.Commands.AddExtOpeningAutoDimLabels");
            var pb7aOption1 = pulldown2Option.AddPushButton(pb7aOption);
            pb7aOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb7aOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.closed-window-16.png");
            pb7aOption1.ToolTip = "Add exterior opening auto dimension labels.";
            pb7aOption1.SetContextualHelp(helpUrl);

            // Exterior Opening Off Button
            PushButtonData pb7bDim = new PushButtonData("Delete Exterior Opening Auto Dim Labels", "Ext Opening", exeConfigPath, "GarbeRen.Revit.Commands.DeleteExtOpeningAutoDimLabels");
            var pb7bDim1 = pulldownOption.AddPushButton(pb7bDim);
            pb7bDim1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb7bDim1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.closed-window-16.png");
            pb7bDim1.ToolTip = "Delete exterior opening auto dimension labels.";
            pb7bDim1.SetContextualHelp(helpUrl);

            // Object Interior Line On Button
            PushButtonData pb9Dim = new PushButtonData("Add Interior Auto Dimension Line Labels", "Int Dimension", exeConfigPath, "GarbeRen.Revit.Commands.AddIntAutoDimLineLabels");
            var pb9Dim1 = pulldown2Option.AddPushButton(pb9Dim);
            pb9Dim1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb9Dim1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.grip-lines-dashed-16.png");
            pb9Dim1.ToolTip = "Add interior auto dimension line labels.";
            pb9Dim1.SetContextualHelp(helpUrl);

            // Object Interior Line Off Button
            PushButtonData pb9aDim = new PushButtonData("Delete Interior Auto Dimension Line Labels", "Int Dimension", exeConfigPath, "GarbeRen.Revit.Commands.DeleteIntAutoDimLineLabels");
            var pb9aDim1 = pulldownOption.AddPushButton(pb9aDim);
            pb9aDim1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb9aDim1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.grip-lines-dashed-16.png");
            pb9aDim1.ToolTip = "Delete interior auto dimension line labels.";
            pb9aDim1.SetContextualHelp(helpUrl);

            // Object Interior Wall On Button
            PushButtonData pb9bDim = new PushButtonData("Add Interior Auto Dimension Wall Override Labels", "Int Wall Override", exeConfigPath, "GarbeRen.Revit.Commands.AddIntAutoDimWallOverrideLabels");
            var pb9bDim1 = pulldown2Option.AddPushButton(pb9bDim);
            pb9bDim1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb9bDim1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.tune-16.png");
            pb9bDim1.ToolTip = "Add interior auto dimension wall override labels.";
            pb9bDim1.SetContextualHelp(helpUrl);

            // Object Interior Wall Off Button
            PushButtonData pb9cDim = new PushButtonData("Delete Interior Auto Dimension Wall Override Labels", "Int Wall Override", exeConfigPath, "GarbeRen.Revit.Commands.DeleteIntAutoDimWallOverrideLabels");
            var pb9cDim1 = pulldownOption.AddPushButton(pb9cDim);
            pb9cDim1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb9cDim1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.tune-16.png");
            pb9cDim1.ToolTip = "Delete interior auto dimension wall override labels.";
            pb9cDim1.SetContextualHelp(helpUrl);

            // Error On Button
            PushButtonData pb10EaOption = new PushButtonData("Add Error Option Labels", "Errors", exeConfigPath, "GarbeRen.Revit.Commands.AddErrorOptionLabels");
            // Errors has an On entry only, with no Delete counterpart. The On menu therefore ends
            // with twelve entries and the Off menu with eleven.
            var pb10EaOption1 = pulldown2Option.AddPushButton(pb10EaOption);
            pb10EaOption1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb10EaOption1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.error-16.png");
            pb10EaOption1.ToolTip = "Add error option labels.";
            pb10EaOption1.SetContextualHelp(helpUrl);

            // Linked File Off Button
            PushButtonData pb5cDim = new PushButtonData("Delete Linked File Option Labels", "Linked File Option", exeConfigPath, "GarbeRen.Revit.Commands.DeleteLinkedFileOptionLabels");
            // This pair is created Off first and then On, the reverse of the other pairs. Each
            // entry lands in its own pulldown, so both menus still list Linked File Option in the
            // same position.
            var pb5cDim1 = pulldownOption.AddPushButton(pb5cDim);
            pb5cDim1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb5cDim1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.link-16.png");
            pb5cDim1.ToolTip = "Delete linked file option labels.";
            pb5cDim1.SetContextualHelp(helpUrl);

            // Linked File On Button
            PushButtonData pb4cDim = new PushButtonData("Add Linked File Option Labels", "Linked File Option", exeConfigPath, "GarbeRen.Revit.Commands.AddLinkedFileLabels");
            var pb4cDim1 = pulldown2Option.AddPushButton(pb4cDim);
            pb4cDim1.AvailabilityClassName = "GarbeRen.Revit.Commands.InPlaceOptionLabelsAvailability";
            pb4cDim1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.link-16.png");
            pb4cDim1.ToolTip = "Add linked file option labels.";
            pb4cDim1.SetContextualHelp(helpUrl);

            // Add Exterior Dim Btn
            PushButtonData pb19ExtDim = new PushButtonData("Add Exterior Auto Dimensions", "Ext Dimension", exeConfigPath, "GarbeRen.Revit.Commands.AddExteriorAutoDims");
            var pb19ExtDim1 = pulldown2Option.AddPushButton(pb19ExtDim);
            // The exterior-dimension pair uses ExtAutoDimAvailability. Unlike the other label
            // entries, it sets both Image and LargeImage, both to the dim-lines _16 resource.
            pb19ExtDim1.AvailabilityClassName = "GarbeRen.Revit.Commands.ExtAutoDimAvailability";
            pb19ExtDim1.Image = GetEmbeddedImage("GarbeRen.Revit.dim-lines-16.png");
            pb19ExtDim1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.dim-lines-16.png");
            pb19ExtDim1.ToolTip = "Add exterior auto dimensions. Recommended for the Baseplan and Solved drawings.";
            pb19ExtDim1.SetContextualHelp(helpUrl);

            // Delete Exterior Dim Btn
            PushButtonData pb13ExtDim = new PushButtonData("Delete Exterior Auto Dimensions", "Ext Dimension", exeConfigPath, "GarbeRen.Revit.Commands.DeleteExteriorAutoDims");
            var pb13ExtDim1 = pulldownOption.AddPushButton(pb13ExtDim);
            pb13ExtDim1.AvailabilityClassName = "GarbeRen.Revit.Commands.ExtAutoDimAvailability";
            pb13ExtDim1.Image = GetEmbeddedImage("GarbeRen.Revit.dim-lines-16.png");
            pb13ExtDim1.LargeImage = GetEmbeddedImage("GarbeRen.Revit.dim-lines-16.png");
            pb13ExtDim1.ToolTip = "Delete exterior auto dimensions. Recommended for the Baseplan and Solved drawings.";
            pb13ExtDim1.SetContextualHelp(helpUrl);

            //   Panel 1
            //New Ribbon Panel
            var item6 = uiApp.CreateRibbonPanel("GarbeRen", "Solve");

            // PullDown Button
            PulldownButtonData ps = new PulldownButtonData("Preview", "Preview");
            // Preview is the first item on the Solve panel. Its menu holds Full Preview, a
            // separator, then Scope Box Preview, Scope Box Partial Preview and Restore Model.
            var pulldown2 = item6.AddItem(ps) as PulldownButton;
            pulldown2.ToolTip = "Access various project solving and preview options, including full and partial solves, scope box previews, and model restoration. Note: Some features are disabled in a workshare environment.";
            pulldown2.LargeImage = GetEmbeddedImage("GarbeRen.Revit.play-32.png");

            PushButtonData pb1a = new PushButtonData("Full Preview", "Full Preview", exeConfigPath, "GarbeRen.Revit.Commands.SolvePreview");
            var pb1aButton = pulldown2.AddPushButton(pb1a);
            // Each of the four preview entries has its own availability class, so each can be
            // enabled or disabled independently of the others.
            pb1aButton.AvailabilityClassName = "GarbeRen.Revit.Commands.SolvePreviewAvailability";
            pb1aButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.play-16.png");
            pb1aButton.ToolTip = "Solves active project for selected options and displays the cached results in a preview dialog. This is the preferred method for test solves. This feature is disabled in a workshare environment.";
            pb1aButton.SetContextualHelp(helpUrl);

            // The separator keeps Full Preview apart from the three scope-box preview and restore
            // entries.
            pulldown2.AddSeparator();

            //Solve In Place Scope Box preview
            PushButtonData pb1aSiP = new PushButtonData("Scope Box Preview", "Scope Box Preview", exeConfigPath, "GarbeRen.Revit.Commands.SolveInPlace");
            var pb1aSipButton = pulldown2.AddPushButton(pb1aSiP);
            pb1aSipButton.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveInPlaceAvailability";
            pb1aSipButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.play-16.png");
            pb1aSipButton.ToolTip = "An efficient non-production preview method that temporarily solves user selected scope box options to the active project without requiring full project processing. The scope box preview will initiate with a typical option selection solve dialog. The temporarily solved scope box content will exist as a Revit model group allowing for interactive in-place edits that will also drive changes to the scope box content within its original pre-solved location.";
            pb1aSipButton.SetContextualHelp(helpUrl);

            // partial solve scope box preview
            PushButtonData pb1baSiP = new PushButtonData("Scope Box Partial Preview", "Scope Box Partial Preview", exeConfigPath, "GarbeRen.Revit.Commands.SolveInPlacePartial");
            var pb1baSipButton = pulldown2.AddPushButton(pb1baSiP);
            pb1baSipButton.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveInPlacePartialAvailability";
            pb1baSipButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.play-16.png");
            pb1baSipButton.ToolTip = "An efficient non-production preview method that temporarily solves user selected scope box options to the active project without requiring full project processing. The scope box 'partial' preview allows the user to select multiple scope box options to initiate and will ignore any option selection rules allowing multiple incompatible solved results to stack for overlapping comparison. The temporarily solved scope box content will exist as a Revit model group allowing for interactive in-place edits that will also drive changes to the scope box content within its original pre-solved location. ";
            pb1baSipButton.SetContextualHelp(helpUrl);

            // Restore Model
            PushButtonData restoreModel = new PushButtonData("Restore Model", "Restore Model", exeConfigPath, "GarbeRen.Revit.Commands.ReverseSolveInPlace");
            var restoreModelButton = pulldown2.AddPushButton(restoreModel);
            restoreModelButton.AvailabilityClassName = "GarbeRen.Revit.Commands.ReverseSolveInPlaceAvailability";
            restoreModelButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.play-16.png");
            restoreModelButton.ToolTip = "Restores the model while saving changes made during a scope box preview or scope box partial solve";
            restoreModelButton.SetContextualHelp(helpUrl);

            // PullDown Solve Button
            PulldownButtonData ps2 = new PulldownButtonData("Solve Project", "Project");
            // The Project pulldown holds Project and Multi-Project. Both share
            // SolveProjectAvailability with Option Sets and View Solve History.
            var pulldown2S = item6.AddItem(ps2) as PulldownButton;
            pulldown2S.ToolTip = "Execute solving operations for active and multiple projects, creating new projects based on selected options and automatically opening them upon completion.";
            pulldown2S.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Home_32.png");

            // Single Solve
            PushButtonData pb1aS = new PushButtonData("Solve Active Project", "Project", exeConfigPath, "GarbeRen.Revit.Commands.SolveProject");
            var pb1aSButton = pulldown2S.AddPushButton(pb1aS);
            pb1aSButton.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveProjectAvailability";
            pb1aSButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Home_16.png");
            pb1aSButton.ToolTip = "Solves the active project for selected options to create a new project and automatically opens the new project upon completion.";
            pb1aSButton.SetContextualHelp(helpUrl);

            // Multiple Solve
            PushButtonData pb1aSMulti = new PushButtonData("Solve Multiple Projects", "Multi-Project", exeConfigPath, "GarbeRen.Revit.Commands.SolveMultipleProjects");
            var pb1aSMultiButton = pulldown2S.AddPushButton(pb1aSMulti);
            pb1aSMultiButton.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveProjectAvailability";
            pb1aSMultiButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Home_16.png");
            pb1aSMultiButton.ToolTip = "Solves multiple project files for selected options.";
            pb1aSMultiButton.SetContextualHelp(helpUrl);

            // Solve Option Set
            PushButtonData pb2a = new PushButtonData("Solve Option Sets", "Option Sets", exeConfigPath, "GarbeRen.Revit.Commands.SolveOptionSets");
            pb2a.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveProjectAvailability";
            pb2a.Image = GetEmbeddedImage("GarbeRen.Revit.Library_16.png");
            pb2a.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Library_32.png");
            pb2a.SetContextualHelp(helpUrl);
            pb2a.ToolTip = "Solves project(s) for selected option sets to create new option set projects.";

            // Solve Lot
            PushButtonData pb3Solve = new PushButtonData("Solve Lot Job", "Lot Job", exeConfigPath, "GarbeRen.Revit.Commands.SolveLot");
            // Lot Job has its own SolveLotAvailability, unlike the other project-level solve
            // buttons.
            pb3Solve.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveLotAvailability";
            pb3Solve.Image = GetEmbeddedImage("GarbeRen.Revit.marker-16.png");
            pb3Solve.LargeImage = GetEmbeddedImage("GarbeRen.Revit.marker-32.png");
            pb3Solve.SetContextualHelp(helpUrl);
            pb3Solve.ToolTip = "Solves to create a new lot specific project with specified name, location and published documentation as defined by Lot Job settings and selected options.";

            // Reload Project File Links
            PushButtonData rpflBtn = new PushButtonData("Reload Project File Links", "Reload Project File Links", exeConfigPath, "GarbeRen.Revit.Commands.ReloadProjectFileLinks");
            rpflBtn.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            rpflBtn.Image = GetEmbeddedImage("GarbeRen.Revit.refresh-16.png");
            rpflBtn.LargeImage = GetEmbeddedImage("GarbeRen.Revit.refresh-32.png");
            rpflBtn.SetContextualHelp(helpUrl);
            rpflBtn.ToolTip = "Reload Project File Links.";

            // Solve History
            PushButtonData pb10Solve = new PushButtonData("Solve History", "View Solve History", exeConfigPath, "GarbeRen.Revit.Commands.SolveHistory");
            pb10Solve.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveProjectAvailability";
            pb10Solve.Image = GetEmbeddedImage("GarbeRen.Revit.time-machine-16.png");
            pb10Solve.LargeImage = GetEmbeddedImage("GarbeRen.Revit.time-machine-32.png");
            pb10Solve.SetContextualHelp(helpUrl);
            pb10Solve.ToolTip = "Opens the solve history browser and can be useful for troubleshooting solves with errors.";

            // Server Monitor
            PushButtonData pb11Solve = new PushButtonData("GarbeRen Remote Monitor", "GarbeRen Remote Monitor", exeConfigPath, "GarbeRen.Revit.Commands.ServerMonitor");
            pb11Solve.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb11Solve.Image = GetEmbeddedImage("GarbeRen.Revit.heart-monitor-16.png");
            pb11Solve.LargeImage = GetEmbeddedImage("GarbeRen.Revit.heart-monitor-32.png");
            pb11Solve.SetContextualHelp(helpUrl);
            pb11Solve.ToolTip = "Opens the GarbeRen Remote Monitor to view progress of jobs.";

            // Insert Multifamily
            PushButtonData pb12Solve = new PushButtonData("Insert Multifamily RFA", "Insert Multifamily Family", exeConfigPath, "GarbeRen.Revit.Commands.InsertMultifamilyRFA");
            pb12Solve.AvailabilityClassName = "GarbeRen.Revit.Commands.InsertMultiFamAvailability";
            pb12Solve.Image = GetEmbeddedImage("GarbeRen.Revit.Multifamily-16.png");
            pb12Solve.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Multifamily-32.png");
            pb12Solve.SetContextualHelp(helpUrl);
            pb12Solve.ToolTip = "Insert a multifamily family into the active project.";
            // Option Sets and Lot Job are added only now, after Insert Multifamily has been
            // configured, so they appear as large buttons to the right of the Project pulldown.
            item6.AddItem(pb2a);
            item6.AddItem(pb3Solve);

            // Update Multifamily
            PulldownButtonData pb20Solve = new PulldownButtonData("Multifamily Solve", "Multifamily");
            // The Multifamily pulldown holds Create and Edit, each with a dedicated availability
            // class.
            var pulldown2Solve = item6.AddItem(pb20Solve) as PulldownButton;
            pulldown2Solve.ToolTip = "Create or edit a multi-unit townhome configuration.";
            pulldown2Solve.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Multifamily-32.png");

            // Solve Multifamily
            PushButtonData pb10aSolve = new PushButtonData("Solve Multifamily", "Create", exeConfigPath, "GarbeRen.Revit.Commands.SolveMultifamily");
            var pb10aSolveButton = pulldown2Solve.AddPushButton(pb10aSolve);
            pb10aSolveButton.AvailabilityClassName = "GarbeRen.Revit.Commands.SolveMultifamilyAvailability";
            pb10aSolveButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Multifamily-16.png");
            pb10aSolveButton.ToolTip = "Solves multiple projects for a multi-unit townhome configuration at the same time.";
            pb10aSolveButton.SetContextualHelp(helpUrl);

            // Update Multifamily
            PushButtonData pb11aSolve = new PushButtonData("Edit Multifamily", "Edit", exeConfigPath, "GarbeRen.Revit.Commands.EditMultifamily");
            var pb11aSolveButton = pulldown2Solve.AddPushButton(pb11aSolve);
            pb11aSolveButton.AvailabilityClassName = "GarbeRen.Revit.Commands.EditMultifamilyAvailability";
            pb11aSolveButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Multifamily-16.png");
            pb11aSolveButton.ToolTip = "Edit a previously solved multi-unit townhome configuration.";
            pb11aSolveButton.SetContextualHelp(helpUrl);
            // Every item added to the Solve panel after this marker goes into the expandable area.
            // Reload Project File Links, View Solve History, Remote Monitor and Insert Multifamily
            // stay hidden until the panel is expanded; the Preview, Project, Option Sets, Lot Job
            // and Multifamily items remain visible.
            item6.AddSlideOut();
            // Two stacks are built in the slide-out: Reload Project File Links over View Solve
            // History, and Remote Monitor over Insert Multifamily.
            item6.AddStackedItems(rpflBtn, pb10Solve);
            item6.AddStackedItems(pb11Solve, pb12Solve);
            //   END Panel 1

            // Master Set Tools Panel
            var ItemMasterSetTools = uiApp.CreateRibbonPanel("GarbeRen", "Master Set Tools");

            // Master Set Settings
            PushButtonData pb1aMasterSet = new PushButtonData("Master Set Settings", "Master Set Settings", exeConfigPath, "GarbeRen.Revit.Commands.EditMasterSetSettings");
            pb1aMasterSet.AvailabilityClassName = "GarbeRen.Revit.Commands.SettingsAvailability";
            pb1aMasterSet.Image = GetEmbeddedImage("GarbeRen.Revit.Settings_16.png");
            pb1aMasterSet.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Settings_32.png");
            pb1aMasterSet.SetContextualHelp(helpUrl);
            pb1aMasterSet.ToolTip = "Opens the master set settings dialog.";

            // Insert Solved DWG Links
            PushButtonData pb4aMasterSet = new PushButtonData("CAD Link Views", "CAD Link Views", exeConfigPath, "GarbeRen.Revit.Commands.InsertSolvedDWGLinks");
            pb4aMasterSet.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb4aMasterSet.Image = GetEmbeddedImage("GarbeRen.Revit.floor-plan-16.png");
            pb4aMasterSet.LargeImage = GetEmbeddedImage("GarbeRen.Revit.floor-plan-32.png");
            pb4aMasterSet.SetContextualHelp(helpUrl);
            pb4aMasterSet.ToolTip = "Opens the CAD link views dialog.";

            // Create Revit Links
            PushButtonData pb4bMasterSet = new PushButtonData("Revit Link Views", "Revit Link Views", exeConfigPath, "GarbeRen.Revit.Commands.CreateSolvedRevitLinkViews");
            pb4bMasterSet.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb4bMasterSet.Image = GetEmbeddedImage("GarbeRen.Revit.floor-plan-16.png");
            pb4bMasterSet.LargeImage = GetEmbeddedImage("GarbeRen.Revit.floor-plan-32.png");
            pb4bMasterSet.SetContextualHelp(helpUrl);
            pb4bMasterSet.ToolTip = "Opens the revit link views dialog.";

            // Sheet Push Button
            PushButtonData pb19xMasterSet = new PushButtonData("Quick Sheets", "Quick Sheets", exeConfigPath, "GarbeRen.Revit.Commands.QuickSheets");
            pb19xMasterSet.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb19xMasterSet.Image = GetEmbeddedImage("GarbeRen.Revit.quick-mode-on-16.png");
            pb19xMasterSet.LargeImage = GetEmbeddedImage("GarbeRen.Revit.quick-mode-on-32.png");
            pb19xMasterSet.SetContextualHelp(helpUrl);
            pb19xMasterSet.ToolTip = "Opens the quick sheets dialog.";

            //Purge Unused Push Button
            PushButtonData pb10Item = new PushButtonData("Purge Unused", "Purge Unused", exeConfigPath, "GarbeRen.Revit.Commands.PurgeMasterSet");
            pb10Item.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb10Item.Image = GetEmbeddedImage("GarbeRen.Revit.broom-16.png");
            pb10Item.LargeImage = GetEmbeddedImage("GarbeRen.Revit.broom-32.png");
            pb10Item.SetContextualHelp(helpUrl);
            pb10Item.ToolTip = "Opens the purge unused dialog. Purges unused option set views and files.";
            // Master Set Settings, Quick Sheets and Purge Unused form the first stack, and the CAD
            // and Revit link-view buttons the second. So the link-view buttons are created before
            // Quick Sheets but shown after it.
            ItemMasterSetTools.AddStackedItems(pb1aMasterSet, pb19xMasterSet, pb10Item);
            ItemMasterSetTools.AddStackedItems(pb4aMasterSet, pb4bMasterSet);

            // Detail Management Panel
            var ItemDetailTools = uiApp.CreateRibbonPanel("GarbeRen", " Detail Management ");

            // Detail Settings
            PushButtonData pb1aDetailMgmt = new PushButtonData("Detail Settings", "Detail\r\nSettings", exeConfigPath, "GarbeRen.Revit.Commands.EditDetailSettings");
            // Detail Settings, Assign Detail and Collect Details form one stack, and Update
            // Details with Detail Browser another. Assign Detail is the only one with a dedicated
            // class; Detail Settings uses SettingsAvailability and the rest use the general class.
            pb1aDetailMgmt.AvailabilityClassName = "GarbeRen.Revit.Commands.SettingsAvailability";
            pb1aDetailMgmt.Image = GetEmbeddedImage("GarbeRen.Revit.Settings_16.png");
            pb1aDetailMgmt.LargeImage = GetEmbeddedImage("GarbeRen.Revit.Settings_32.png");
            pb1aDetailMgmt.SetContextualHelp(helpUrl);
            pb1aDetailMgmt.ToolTip = "The 'Detail Settings' feature provides fine-tuned control over key parameters for detail management and sheet generation within GarbeRen. This configuration tool streamlines the workflow and ensures precision and consistency in detail-related tasks. This powerful feature is accessed through the 'Detail Management' section of the GarbeRen tab, where users can define settings that determine how various functions work and improve control over details and sheets.";

            // Detail Assign
            PushButtonData pb2aDetailMgmt = new PushButtonData("Assign Detail", "Assign Detail", exeConfigPath, "GarbeRen.Revit.Commands.AssignDetail");
            pb2aDetailMgmt.AvailabilityClassName = "GarbeRen.Revit.Commands.AssignDetailAvailability";
            pb2aDetailMgmt.Image = GetEmbeddedImage("GarbeRen.Revit.link-16.png");
            pb2aDetailMgmt.LargeImage = GetEmbeddedImage("GarbeRen.Revit.link-32.png");
            pb2aDetailMgmt.SetContextualHelp(helpUrl);
            pb2aDetailMgmt.ToolTip = "The 'Assign Detail' feature simplifies the process of linking specific detail views from the master detail project to corresponding detail bubbles in the current project. This feature provides an efficient way to link the desired detail views to the corresponding detail bubbles, ensuring accuracy and organization within the project. Select detail bubbles and select the corresponding detail from the master detail project to complete the assignments.";

            // Detail Collect
            PushButtonData pb3aDetailMgmt = new PushButtonData("Collect Details", "Collect Details", exeConfigPath, "GarbeRen.Revit.Commands.CollectDetails");
            pb3aDetailMgmt.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb3aDetailMgmt.Image = GetEmbeddedImage("GarbeRen.Revit.find-and-replace_16.png");
            pb3aDetailMgmt.LargeImage = GetEmbeddedImage("GarbeRen.Revit.find-and-replace_32.png");
            pb3aDetailMgmt.SetContextualHelp(helpUrl);
            pb3aDetailMgmt.ToolTip = "This feature manages details by collecting assigned detail bubbles from all project views, importing details from a linked master detail project, generating sheets using an assigned template, and back annotating sheet numbers on detail bubbles for reference.";

            // Detail Purge
            PushButtonData pb22DetailMgmt = new PushButtonData("Update Details", "Update Details", exeConfigPath, "GarbeRen.Revit.Commands.PurgeDetail");
            // Update Details runs the PurgeDetail command class, so its caption and class name
            // differ.
            pb22DetailMgmt.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb22DetailMgmt.Image = GetEmbeddedImage("GarbeRen.Revit.broom-16.png");
            pb22DetailMgmt.LargeImage = GetEmbeddedImage("GarbeRen.Revit.broom-32.png");
            pb22DetailMgmt.SetContextualHelp(helpUrl);
            pb22DetailMgmt.ToolTip = "The 'Update Details' feature serves the essential purpose of keeping detail bubbles up to date by identifying and resolving discrepancies between the detail bubbles and detail sheets. It checks for changes in sheet assignments and viewport numbers, ensuring that the detail bubbles accurately reflect the current project status. Use this feature when manually reordering details, changing viewport numbers, or as part of regular project maintenance to maintain consistency.";

            // Detail Browser
            PushButtonData pb33DetailMgmt = new PushButtonData("Detail Browser", "Detail Browser", exeConfigPath, "GarbeRen.Revit.Commands.DetailBrowser");
            pb33DetailMgmt.AvailabilityClassName = "GarbeRen.Revit.Commands.GarbeRenAvailability";
            pb33DetailMgmt.Image = GetEmbeddedImage("GarbeRen.Revit.web_asset_16.png");
            pb33DetailMgmt.LargeImage = GetEmbeddedImage("GarbeRen.Revit.web_asset_32.png");
            pb33DetailMgmt.SetContextualHelp(helpUrl);
            pb33DetailMgmt.ToolTip = "The 'Detail Browser' feature is a powerful tool that streamlines and improves the management of detail information within the GarbeRen project. It provides a centralized view for reviewing, updating and organizing detail data, ensuring efficient management and data accuracy. Use it for reviewing and updating details, error checking and correction, bulk detail assignments, and as part of your regular detail management workflow.";

            // Add to dedicated Detail Manager panel.
            ItemDetailTools.AddStackedItems(pb1aDetailMgmt, pb2aDetailMgmt, pb3aDetailMgmt);
            ItemDetailTools.AddStackedItems(pb22DetailMgmt, pb33DetailMgmt);

            // Server panel
            if (LicenseTools.IsServer(lv))
            {
                // The Remote panel exists only when the validator reports a server license. Its
                // single button sets no AvailabilityClassName, so Revit's default availability
                // rule applies to it.
                var itemZ = uiApp.CreateRibbonPanel("GarbeRen", "GarbeRen Remote");
                PushButtonData pbServerA = new PushButtonData("Remote", "Remote", exeConfigPath, "GarbeRen.Revit.Commands.Server");
                pbServerA.Image = GetEmbeddedImage("GarbeRen.Revit.GarbeRen_16.png");
                pbServerA.LargeImage = GetEmbeddedImage("GarbeRen.Revit.GarbeRen_32.png");
                pbServerA.SetContextualHelp(helpUrl);
                pbServerA.ToolTip = "Opens the GarbeRen Remote palette.";
                itemZ.AddItem(pbServerA);
            }

            // The beta check and the new-release check are exclusive. A beta build shows its
            // version as a button and never asks for a newer release.
            if (BackwardCompatibleFactory.IsBetaApp())
            {
                Assembly thisAssemblyBeta = Assembly.GetExecutingAssembly();
                // The caption and tooltip come from the DLL's file version resource, which is
                // separate from the assembly version that the update check below reads.
                FileVersionInfo DllVersionInfo = FileVersionInfo.GetVersionInfo(thisAssemblyBeta.Location);
                var itemBeta = uiApp.CreateRibbonPanel("GarbeRen", "Beta");
                PushButtonData pdPanelBeta = new PushButtonData("Beta", DllVersionInfo.FileVersion, exeConfigPath, "GarbeRen.Revit.Commands.Beta");
                pdPanelBeta.LargeImage = GetEmbeddedImage("GarbeRen.Revit.beta-32.png");
                pdPanelBeta.Image = GetEmbeddedImage("GarbeRen.Revit.beta-16.png");
                pdPanelBeta.ToolTip = "You are using GarbeRen Beta Version: " + DllVersionInfo.FileVersion;
                pdPanelBeta.SetContextualHelp(helpUrl);
                itemBeta.AddItem(pdPanelBeta);
            }
            else
            {
                // New release notification
                try
                {
                    string s2 = "";
                    s2 = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                    s2 = s2.Substring(0, s2.LastIndexOf("."));
                    var qLicense = lv.QlmLicenseObject;
                    string s1 = "";
                    string s3 = "";
                    string releaseDate = "";
                    // GetLatestVersion is asked for this product's latest release, given its major
                    // and minor version. Only the returned string is read afterwards; the out
                    // values are not used.
                    string latestFullVersion = qLicense.GetLatestVersion(string.Empty, qLicense.ProductID, qLicense.MajorVersion, qLicense.MinorVersion, out s1, out s3, out releaseDate);
                    string[] ss2 = s2.Split('.');
                    // The returned string is split on '/' into one or more entries. Each entry is
                    // trimmed and split on '.', and its first three parts become integers. A null
                    // result makes Split throw, and the catch below handles it.
                    string[] lm = latestFullVersion.Split('/');
                    foreach (string s in lm)
                    {
                        var onePast = s.Trim();
                        string[] lmPart = onePast.Split('.');
                        // Conversions.ToInteger throws on text that is not numeric. Such an entry
                        // ends the loop, and the failure is logged by the catch.
                        int refMajor = Conversions.ToInteger(ss2[0]);
                        int refMinor = Conversions.ToInteger(ss2[1]);
                        int refPMinor = Conversions.ToInteger(ss2[2]);
                        int lpMajor = Conversions.ToInteger(lmPart[0]);
                        int lpMinor = Conversions.ToInteger(lmPart[1]);
                        int lpPMinor = Conversions.ToInteger(lmPart[2]);

                        // Only an entry with the same major version is compared, and the loop
                        // stops after the first such entry whether or not it is newer. Running
                        // 3.2.5 against '4.0.1 / 3.2.7' skips 4.0.1, then adds the panel for
                        // 3.2.7. Against '3.1.9' alone, nothing is added.
                        if (refMajor == lpMajor)
                        {
                            // && binds tighter than ||, so this reads: newer minor, or same minor
                            // with a newer patch. For a running 3.2.5, 3.3.0 qualifies on the
                            // minor, 3.2.6 on the patch, and 3.2.5 itself does not qualify.
                            if (lpMinor > refMinor || lpMinor == refMinor && lpPMinor > refPMinor)
                            {
                                var itemNewReleaseObj = uiApp.CreateRibbonPanel("GarbeRen", "New Version");

                                // The button's internal name uses the whole returned string, while
                                // the caption uses only the matching entry, for example '3.2.7
                                // Available'.
                                PushButtonData newReleaseVersionPushButton = new PushButtonData(latestFullVersion + " Available", onePast + " Available", exeConfigPath, "GarbeRen.Revit.Commands.GetLatestVersion");
                                newReleaseVersionPushButton.LargeImage = GetEmbeddedImage("GarbeRen.Revit.new-32.png");
                                newReleaseVersionPushButton.Image = GetEmbeddedImage("GarbeRen.Revit.new-16.png");
                                newReleaseVersionPushButton.ToolTip = "New version available. Please refer to release notes in the About dialog for more information.";
                                newReleaseVersionPushButton.SetContextualHelp(helpUrl);
                                itemNewReleaseObj.AddItem(newReleaseVersionPushButton);
                            }
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in the version check is recorded, logged as a warning and
                    // cleared, and startup then goes on to register the updater. This covers a
                    // null or malformed response and a version with fewer than three parts.
                    ProjectData.SetProjectError(ex);
                    Logger.LogWarning(ex);
                    ProjectData.ClearProjectError();
                }
            }


            // Initialize and register the updater for the SolTable size property
            _solTableSizeUpdater = new SelectedOptionsListSizeUpdater(uiApp.ActiveAddInId);
            // The updater is registered after the whole ribbon is built, using the add-in id that
            // Revit assigned for this session. The instance is stored in _solTableSizeUpdater so
            // it stays reachable after this method returns.
            UpdaterRegistry.RegisterUpdater(_solTableSizeUpdater);

            // Returning Result = Succeeded, causes Revit to continue loading.
            return Result.Succeeded;
        }
    }
}
