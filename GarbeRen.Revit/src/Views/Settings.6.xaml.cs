/*
 * Builds and drives a settings window for one Revit document. The constructor reads the project's
 * settings file and several application settings, and checks the document for the default primary
 * solve view and the 'Selected Options List' family. It then creates empty collections for the
 * lists the window shows and finally makes the window its own DataContext, so the bindings set up
 * in InitializeComponent resolve against its own properties.
 * LoadSelectedOptionsListFamilyCommandExecute loads that family from the installed Resources
 * folder when it is absent. TextBox_PreviewTextInput limits the extent boxes to whole numbers in
 * metric documents.
 */
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Models;
using GarbeRen.Logging;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels.LLM;
using Microsoft.Win32;
using ZENRERO.Pipeline.SharedLib.DataIsolation.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms.VisualStyles;

using Autodesk.Revit.DB;
using ZENRERO.Revit;
using System.Windows.Media.Animation;
using System.IO.Packaging;
using Microsoft.VisualBasic;
using Microsoft.Web.WebView2.Wpf;
using ACC = GarbeRen.Revit;
using WView = Microsoft.Web.WebView2.Wpf;
using User = GarbeRen.DataIsolation.Models.User;
using Newtonsoft.Json;
using Duende.IdentityModel;
using Duende.IdentityModel.Client;
using System.Windows.Input;
using System.ComponentModel.Design;

namespace GarbeRen.Revit.Views;

public partial class Settings : Window
{

    /// <summary>
    /// _uiApp is optional: when it is null, uiApp keeps whatever value it already had, while doc is
    /// always assigned.
    /// </summary>
    public Settings(Document _doc, UIApplication _uiApp = null)
    {
        InitializeComponent();

        if (_uiApp is object)
        {
            uiApp = _uiApp;
        }

        doc = _doc;

        // Read before DisableBackupGarberenXML, which takes lspecFile.
        lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

        IsProjectInfoEditable = true;
        ErrorMessage = "";

        // Check whether the default primary solve view exists
        var viewPlans = new FilteredElementCollector(doc)
                    .OfClass(typeof(ViewPlan))
                    .WhereElementIsNotElementType()
                    .Select(vp => (ViewPlan)vp)
                    .Where(vp => vp.Name == GarbeRenDefaults.DefaultPrimarySolveViewName);

        // Count() runs the collector, so any plan view whose name matches the default solve view
        // name sets the flag; otherwise it stays at its default.
        if (viewPlans.Count() > 0)
        {
            DefaultPrimarySolveViewExist = true;
        }


        // Only reports whether the family is in the document; loading it is left to
        // LoadSelectedOptionsListFamilyCommandExecute.
        IsSelectedOptionsListFamilyLoaded = ProjectTools.IsFamilyLoaded(doc, "Selected Options List");

        ProjectSettings = new GarbeRen.Common.Models.ProjectSettings();
        CleanUpSettings = new GarbeRen.Common.Models.CleanUpSettings();
        ViewTextParameters = new();
        ViewYesNoParameters = new();
        SolveViewGroups = new();
        SolveViews = new();
        ExportIFCViewGroups = new();
        Export3DViews = new();
        ProjectViews = new();
        TextNoteTypes = new();
        LineStyles = new();
        RefPlaneSubCats = new();
        LotJobSheetSets = new();
        FilteredLotJobSheetSets = new();
        QcViewSheetSetList = new();
        QcExportPDFSettingsList = new();
        ProjectFiles = new();
        SolveRoutines = new();
        ProjectDetails = new();
        GlobalExportPDFSettingsList = new();

        GlobalPriority = new();
        GlobalPriority = (Dictionary<GarbeRen.Common.GlobalPriority, string>)(object)DispatchTools.DictGlobalPriority;

        // ----------
        // Remote
        StartRemote = Convert.ToBoolean(SettingTools.GetAppSetting("AutoStartRemote"));

        // ----------
        SetAuthenticationButtonLabel();

        SetUserInformation();

        DisableBackupGarberenXML = SettingTools.GetOptionDisableBackupGarberenXML(lspecFile);
        IncludeGarberenXML = Convert.ToBoolean(SettingTools.GetAppSetting("IncludeGarberenXML"));
        IncludeUserXML = Convert.ToBoolean(SettingTools.GetAppSetting("IncludeUserXML"));
        IncludeHistoryXML = Convert.ToBoolean(SettingTools.GetAppSetting("IncludeHistoryXML"));
        IncludeConnectDb = Convert.ToBoolean(SettingTools.GetAppSetting("IncludeConnectPendingDatabase"));

        // ACC
        UserName = Environment.UserName;
        AutoLogin = Convert.ToBoolean(SettingTools.GetAppSetting("AutoSignInACC"));
        AutoLoginExecutable = SettingTools.GetAppSetting("ACCAutoLoginExecutableLocation");

        // X-Ray 
        IsXrayInstalled = SettingTools.IsXrayInstalled();

        // Assigned last so that, when the bindings first resolve, every bound collection and flag
        // above already holds its value.
        DataContext = this;

    }
    private void LoadSelectedOptionsListFamilyCommandExecute()
    {
        Logger.LogDebug($"{nameof(Settings)}.{nameof(LoadSelectedOptionsListFamilyCommandExecute)}");

        // Get the path to and load 'Selected Options List.rfa'
        var assembly = Assembly.GetExecutingAssembly();
        var info = new FileInfo(assembly.Location);
        // The Resources folder sits beside the assembly's parent folder: an assembly in <root>\bin
        // resolves to <root>\Resources\Selected Options List.rfa.
        var optionalListFamilyPath = $@"{info.Directory.Parent.FullName}\Resources\Selected Options List.rfa";
        if (File.Exists(optionalListFamilyPath))
        {
            try
            {
                var selectedListFamilies = new FilteredElementCollector(doc)
                    .OfClass(typeof(Family))
                    .Select(fam => (Family)fam)
                    .Where(fam => fam.Name == "Selected Options List");

                // Loads only when no family of that name exists, so a second call does not load a
                // duplicate.
                if (selectedListFamilies.Count() < 1)
                {
                    // Revit only allows document changes inside an open transaction, so LoadFamily
                    // runs between Start and Commit.
                    using (var t = new Transaction(doc, "Load GarbeRen Selected Options List Family"))
                    {
                        t.Start();

                        doc.LoadFamily(optionalListFamilyPath);

                        t.Commit();
                    }
                }

                // Runs whether the family was just loaded or was already present, so the flag and
                // the table refresh also follow an earlier load.
                MessageBox.Show($"Family '{"Selected Options List"}' has been loaded. Use this family to display option selections in a table format.", "Selected Options List Family Loaded", MessageBoxButton.OK, MessageBoxImage.Information);
                this.IsSelectedOptionsListFamilyLoaded = true;
                ExtApp.thisApp?.RefreshSolTableTrigger(this.doc);
            }
            catch (Exception ex)
            {
                // On failure the error is shown and logged, and IsSelectedOptionsListFamilyLoaded
                // is not set.
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading Selected Options List Family");
                Logger.LogError($"{nameof(Settings)}.{nameof(LoadSelectedOptionsListFamilyCommandExecute)}", ex);
            }
        }
        else
        {
            // Reached when the .rfa file is missing from disk; nothing is loaded and no flag
            // changes.
            MessageBox.Show($"Unable to locate '{"Selected Options List.rfa"}' file.", "Error Loading Selected Options List Family.  Please reinstall Garberen to ensure the family is mapped correctly.", MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }

   
    private void TextBox_PreviewTextInput(object sender,
      TextCompositionEventArgs e)
    {

        var vm = DataContext as GarbeRen.Revit.Views.Settings;
        if (vm != null && vm.CenterLabelMaxObjectExtents.doc != null)
        {
            if (vm.CenterLabelMaxObjectExtents.doc.DisplayUnitSystem == DisplayUnit.METRIC)
            {
                int d;
                // Setting Handled to true drops the typed text: "5" parses and is kept, while "."
                // or "-" fails and is rejected. In non-metric documents no input is filtered.
                e.Handled = !int.TryParse(e.Text, out d);
            }
        }
    }

    /// <summary>
    /// Created in InitializeComponent so other members can reach the controls that need event
    /// handlers or bindings.
    /// </summary>
    internal TabControl tabs;
    internal DataGrid dgExport3DViews;
    internal DataGrid dgProjectFiles;
    internal DataGrid dgSolveRoutines;
    internal TreeView tvProjectDetails;
    internal DataGrid dgLotJobSheetSets;
    internal CheckBox cbSolveBackupRVTFile;
    internal ListBox lbLotExcludeFilesAndFolders;
    internal CheckBox cbPostSolveAll;
    internal CheckBox cbPostSolveBackupRVTFile;
    internal ListBox lbPostLotExcludeFilesAndFolders;
    internal CheckBox cbPostBackupSolveProjFile;
    internal CheckBox cbPostSolvedXMLFile;
    internal CheckBox cbUseXray;
    internal CheckBox cbVersionLimit;
    internal System.Windows.Controls.ComboBox cboQcViewSheetSet;
    internal System.Windows.Controls.ComboBox cboQcExportPDFSettings;

    /// <summary>
    /// Builds the whole window in code instead of markup. The data bindings name properties of this
    /// class and only take effect once the constructor sets DataContext. There are eight tabs, plus
    /// an OK/Cancel row that is added to the DockPanel first and docked at the bottom, so the tab
    /// control fills the remaining space. Sheet-set rows get their double-click handler through a
    /// row style, so each DataGridRow raises it, not the grid as a whole.
    /// </summary>
    public void InitializeComponent()
    {
        Closed += Window_Closed;

        // Views
        var maxObjectExtentsTextBox = new System.Windows.Controls.TextBox();
        maxObjectExtentsTextBox.PreviewTextInput += TextBox_PreviewTextInput;
        var maxObjectExtentsTextBox2 = new System.Windows.Controls.TextBox();
        maxObjectExtentsTextBox2.PreviewTextInput += TextBox_PreviewTextInput;

        dgExport3DViews = new DataGrid();
        dgExport3DViews.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding(nameof(Export3DViews)));

        var viewsPanel = new StackPanel();
        viewsPanel.Children.Add(maxObjectExtentsTextBox);
        viewsPanel.Children.Add(maxObjectExtentsTextBox2);
        viewsPanel.Children.Add(dgExport3DViews);

        // Project files
        dgProjectFiles = new DataGrid();
        dgProjectFiles.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding(nameof(ProjectFiles)));
        dgProjectFiles.MouseDoubleClick += ProjectFiles_MouseDoubleClick;

        // Solve routines
        dgSolveRoutines = new DataGrid();
        dgSolveRoutines.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding(nameof(SolveRoutines)));
        dgSolveRoutines.MouseDoubleClick += SolveRoutines_MouseDoubleClick;

        // Project details
        tvProjectDetails = new TreeView();
        tvProjectDetails.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding(nameof(ProjectDetails)));
        var checkAllMenuItem = new System.Windows.Controls.MenuItem { Header = "Check All" };
        checkAllMenuItem.Click += CheckAllProjectDetails_Click;
        var uncheckAllMenuItem = new System.Windows.Controls.MenuItem { Header = "Uncheck All" };
        uncheckAllMenuItem.Click += UncheckAllProjectDetails_Click;
        var projectDetailsMenu = new System.Windows.Controls.ContextMenu();
        projectDetailsMenu.Items.Add(checkAllMenuItem);
        projectDetailsMenu.Items.Add(uncheckAllMenuItem);
        tvProjectDetails.ContextMenu = projectDetailsMenu;

        // Sheet sets
        dgLotJobSheetSets = new DataGrid();
        var sheetSetRowStyle = new Style(typeof(DataGridRow));
        sheetSetRowStyle.Setters.Add(new EventSetter(Control.MouseDoubleClickEvent, new MouseButtonEventHandler(dgLotJobSheetSets_MouseDoubleClick)));
        dgLotJobSheetSets.RowStyle = sheetSetRowStyle;

        // Backups
        cbSolveBackupRVTFile = new CheckBox();
        cbSolveBackupRVTFile.Checked += (s, args) => CheckLotBackupRVTFileChecked();
        cbSolveBackupRVTFile.Unchecked += (s, args) => CheckLotBackupRVTFileChecked();
        lbLotExcludeFilesAndFolders = new ListBox();

        cbPostSolveAll = new CheckBox();
        cbPostSolveAll.Checked += (s, args) => CheckSelectedPostLotJobChecked();
        cbPostSolveAll.Unchecked += (s, args) => CheckSelectedPostLotJobChecked();
        cbPostSolveBackupRVTFile = new CheckBox();
        cbPostSolveBackupRVTFile.Checked += (s, args) => CheckPostLotBackupRVTFileChecked();
        cbPostSolveBackupRVTFile.Unchecked += (s, args) => CheckPostLotBackupRVTFileChecked();
        lbPostLotExcludeFilesAndFolders = new ListBox();
        cbPostBackupSolveProjFile = new CheckBox();
        cbPostSolvedXMLFile = new CheckBox();
        cbUseXray = new CheckBox();
        cbVersionLimit = new CheckBox();

        var backupPanel = new StackPanel();
        backupPanel.Children.Add(cbSolveBackupRVTFile);
        backupPanel.Children.Add(lbLotExcludeFilesAndFolders);
        backupPanel.Children.Add(cbPostSolveAll);
        backupPanel.Children.Add(cbPostSolveBackupRVTFile);
        backupPanel.Children.Add(lbPostLotExcludeFilesAndFolders);
        backupPanel.Children.Add(cbPostBackupSolveProjFile);
        backupPanel.Children.Add(cbPostSolvedXMLFile);
        backupPanel.Children.Add(cbUseXray);
        backupPanel.Children.Add(cbVersionLimit);

        // QC
        cboQcViewSheetSet = new System.Windows.Controls.ComboBox();
        cboQcViewSheetSet.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding(nameof(QcViewSheetSetList)));
        cboQcExportPDFSettings = new System.Windows.Controls.ComboBox();
        cboQcExportPDFSettings.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding(nameof(QcExportPDFSettingsList)));

        var qcPanel = new StackPanel();
        qcPanel.Children.Add(cboQcViewSheetSet);
        qcPanel.Children.Add(cboQcExportPDFSettings);

        // General
        var dispatchQueueButton = new Button { Content = "Dispatch Queue" };
        dispatchQueueButton.Click += DispatchQueue_Click;
        var defaultJobLocationButton = new Button { Content = "Default Job Location" };
        defaultJobLocationButton.Click += DefaultJobLocation_Click;
        var xrayDatabaseButton = new Button { Content = "X-Ray Database" };
        xrayDatabaseButton.Click += XrayDatabase_Click;

        var generalPanel = new StackPanel();
        generalPanel.Children.Add(dispatchQueueButton);
        generalPanel.Children.Add(defaultJobLocationButton);
        generalPanel.Children.Add(xrayDatabaseButton);

        tabs = new TabControl();
        tabs.Items.Add(new TabItem { Header = "Views", Content = viewsPanel });
        tabs.Items.Add(new TabItem { Header = "Project Files", Content = dgProjectFiles });
        tabs.Items.Add(new TabItem { Header = "Solve Routines", Content = dgSolveRoutines });
        tabs.Items.Add(new TabItem { Header = "Project Details", Content = tvProjectDetails });
        tabs.Items.Add(new TabItem { Header = "Sheet Sets", Content = dgLotJobSheetSets });
        tabs.Items.Add(new TabItem { Header = "Backup", Content = backupPanel });
        tabs.Items.Add(new TabItem { Header = "QC", Content = qcPanel });
        tabs.Items.Add(new TabItem { Header = "General", Content = generalPanel });

        var okButton = new Button { Content = "OK" };
        okButton.Click += Ok_Click;
        var cancelButton = new Button { Content = "Cancel" };
        cancelButton.Click += Cancel_Click;

        var buttonPanel = new StackPanel { Orientation = Orientation.Horizontal };
        buttonPanel.Children.Add(okButton);
        buttonPanel.Children.Add(cancelButton);

        var root = new DockPanel();
        DockPanel.SetDock(buttonPanel, Dock.Bottom);
        root.Children.Add(buttonPanel);
        root.Children.Add(tabs);

        Content = root;
    }
}
