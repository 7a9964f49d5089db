/*
 * A WPF settings window whose typed wrappers over dependency properties give XAML bindings the
 * options, lists and current selections to show. Browse handlers write a chosen folder or database
 * path into settings only when the user confirms the dialog. Refresh methods rebuild the project
 * file and solve routine lists from the garberen file held in lspecFile, and the lot job sheet
 * sets from the Revit document in doc. The edit and add flows follow one pattern: build a detached
 * copy, hand it to a dialog, save through SettingTools on OK, then refresh so the grids show the
 * stored state. AddLotJobSheetSet refreshes first, because it passes vsslist to its dialog.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Views;


public partial class Settings : Window, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
{
    /// <summary>
    /// Each wrapper below reads and writes through GetValue and SetValue on its registered
    /// dependency property, so XAML bindings and code-behind share one stored value. Boolean,
    /// integer and string getters convert the stored object with the Visual Basic Conversions
    /// helpers rather than a direct cast.
    /// </summary>
    public bool PurgeAfterSolve
    {
        get
        {
            return Conversions.ToBoolean(GetValue(PurgeAfterSolveProperty));
        }
        set
        {
            SetValue(PurgeAfterSolveProperty, value);
        }
    }

    public bool PreserveWorksets
    {
        get
        {
            return Conversions.ToBoolean(GetValue(PreserveWorksetsProperty));
        }
        set
        {
            SetValue(PreserveWorksetsProperty, value);
        }
    }

    /// <summary>
    /// RefreshLotJobSheetSets replaces this collection wholesale rather than editing it in place.
    /// Setting a new instance goes through SetValue, so bindings pick up the new list.
    /// </summary>
    public ObservableCollection<LotJobSheetSet> LotJobSheetSets
    {
        get
        {
            return (ObservableCollection<LotJobSheetSet>)GetValue(LotJobSheetSetsProperty);
        }
        set
        {
            SetValue(LotJobSheetSetsProperty, value);
        }
    }

    public ObservableCollection<LotJobSheetSet> FilteredLotJobSheetSets
    {
        get
        {
            return (ObservableCollection<LotJobSheetSet>)GetValue(FilteredLotJobSheetSetsProperty);
        }
        set
        {
            SetValue(FilteredLotJobSheetSetsProperty, value);
        }
    }

    public LotJobSheetSet SelLotJobSheetSet
    {
        get
        {
            return (LotJobSheetSet)GetValue(SelLotJobSheetSetProperty);
        }
        set
        {
            SetValue(SelLotJobSheetSetProperty, value);
        }
    }

    public ObservableCollection<CategoryModel> RefPlaneSubCats
    {
        get
        {
            return (ObservableCollection<CategoryModel>)GetValue(RefPlaneSubCatsProperty);
        }
        set
        {
            SetValue(RefPlaneSubCatsProperty, value);
        }
    }

    public CategoryModel SelRefPlaneSubCat
    {
        get
        {
            return (CategoryModel)GetValue(SelRefPlaneSubCatProperty);
        }
        set
        {
            SetValue(SelRefPlaneSubCatProperty, value);
        }
    }

    public bool IsSelectedOptionsListFamilyLoaded
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IsSelectedOptionsListFamilyLoadedProperty));
        }
        set
        {
            SetValue(IsSelectedOptionsListFamilyLoadedProperty, value);
        }
    }

    public bool DefaultPrimarySolveViewExist
    {
        get
        {
            return Conversions.ToBoolean(GetValue(DefaultPrimarySolveViewExistProperty));
        }
        set
        {
            SetValue(DefaultPrimarySolveViewExistProperty, value);
        }
    }

    /// <summary>
    /// RefreshProjectFiles replaces this collection after each successful project file edit, so the
    /// grid always reflects what was reloaded from lspecFile.
    /// </summary>
    public ObservableCollection<RevitProjectFile> ProjectFiles
    {
        get
        {
            return (ObservableCollection<RevitProjectFile>)GetValue(ProjectFilesProperty);
        }
        set
        {
            SetValue(ProjectFilesProperty, value);
        }
    }

    /// <summary>
    /// Filled by RefreshSolveRoutines already ordered by SortOrder, so the view can show it without
    /// sorting again.
    /// </summary>
    public ObservableCollection<RevitSolveRoutine> SolveRoutines
    {
        get
        {
            return (ObservableCollection<RevitSolveRoutine>)GetValue(SolveRoutinesProperty);
        }
        set
        {
            SetValue(SolveRoutinesProperty, value);
        }
    }

    public ObservableCollection<ProjectDetailsCategory> ProjectDetails
    {
        get
        {
            return (ObservableCollection<ProjectDetailsCategory>)GetValue(ProjectDetailsProperty);
        }
        set
        {
            SetValue(ProjectDetailsProperty, value);
        }
    }

    public ObservableCollection<DirectoryInfo> LotExcludeFolders
    {
        get
        {
            return (ObservableCollection<DirectoryInfo>)GetValue(LotExcludeFoldersProperty);
        }
        set
        {
            SetValue(LotExcludeFoldersProperty, value);
        }
    }

    public ObservableCollection<FileInfo> LotExcludeFilesAndFolders
    {
        get
        {
            return (ObservableCollection<FileInfo>)GetValue(LotExcludeFilesAndFoldersProperty);
        }
        set
        {
            SetValue(LotExcludeFilesAndFoldersProperty, value);
        }
    }

    public ObservableCollection<FileInfo> PostLotExcludeFilesAndFolders
    {
        get
        {
            return (ObservableCollection<FileInfo>)GetValue(PostLotExcludeFilesAndFoldersProperty);
        }
        set
        {
            SetValue(PostLotExcludeFilesAndFoldersProperty, value);
        }
    }

    public ObservableCollection<FileInfo> CombinedPostLotExcludeFilesAndFolders
    {
        get
        {
            return (ObservableCollection<FileInfo>)GetValue(CombinedPostLotExcludeFilesAndFoldersProperty);
        }
        set
        {
            SetValue(CombinedPostLotExcludeFilesAndFoldersProperty, value);
        }
    }

    public bool PostLotExcludeAllChecked
    {
        get
        {
            return Conversions.ToBoolean(GetValue(PostLotExcludeAllCheckedProperty));
        }
        set
        {
            SetValue(PostLotExcludeAllCheckedProperty, value);
        }
    }

    public bool PostLotSelectAllChecked
    {
        get
        {
            return Conversions.ToBoolean(GetValue(PostLotSelectAllCheckedProperty));
        }
        set
        {
            SetValue(PostLotSelectAllCheckedProperty, value);
        }
    }

    public bool PostLotProjectFileChecked
    {
        get
        {
            return Conversions.ToBoolean(GetValue(PostLotProjectFileCheckedProperty));
        }
        set
        {
            SetValue(PostLotProjectFileCheckedProperty, value);
        }
    }

    public bool PostLotSheetsFileChecked
    {
        get
        {
            return Conversions.ToBoolean(GetValue(PostLotSheetsFileCheckedProperty));
        }
        set
        {
            SetValue(PostLotSheetsFileCheckedProperty, value);
        }
    }

    public bool PostLotXMLFileChecked
    {
        get
        {
            return Conversions.ToBoolean(GetValue(PostLotXMLFileCheckedProperty));
        }
        set
        {
            SetValue(PostLotXMLFileCheckedProperty, value);
        }
    }

    public bool PostLotExcludeNoneChecked
    {
        get
        {
            return Conversions.ToBoolean(GetValue(PostLotExcludeNoneCheckedProperty));
        }
        set
        {
            SetValue(PostLotExcludeNoneCheckedProperty, value);
        }
    }

    public ObservableCollection<ExportPDFSettingsModel> GlobalExportPDFSettingsList
    {
        get
        {
            return (ObservableCollection<ExportPDFSettingsModel>)GetValue(GlobalExportPDFSettingsListProperty);
        }
        set
        {
            SetValue(GlobalExportPDFSettingsListProperty, value);
        }
    }

    /// <summary>
    /// The backing field is GlobalViewSheetSetProperty, without the List suffix the property name
    /// carries, so search for that name when changing its registration.
    /// </summary>
    public ObservableCollection<LotJobSheetSet> GlobalViewSheetSetList
    {
        get
        {
            return (ObservableCollection<LotJobSheetSet>)GetValue(GlobalViewSheetSetProperty);
        }
        set
        {
            SetValue(GlobalViewSheetSetProperty, value);
        }
    }

    public ExportPDFSettingsModel GlobalExportPDFSettingsModel
    {
        get
        {
            return (ExportPDFSettingsModel)GetValue(GlobalExportPDFSettingsModelProperty);
        }
        set
        {
            SetValue(GlobalExportPDFSettingsModelProperty, value);
        }
    }

    public ObservableCollection<ViewSheetSetModel> QcViewSheetSetList
    {
        get
        {
            return (ObservableCollection<ViewSheetSetModel>)GetValue(QcViewSheetSetListProperty);
        }
        set
        {
            SetValue(QcViewSheetSetListProperty, value);
        }
    }

    public ViewSheetSetModel SelQcViewSheetSet
    {
        get
        {
            return (ViewSheetSetModel)GetValue(SelQcViewSheetSetProperty);
        }
        set
        {
            SetValue(SelQcViewSheetSetProperty, value);
        }
    }

    public ObservableCollection<ExportPDFSettingsModel> QcExportPDFSettingsList
    {
        get
        {
            return (ObservableCollection<ExportPDFSettingsModel>)GetValue(QcExportPDFSettingsListProperty);
        }
        set
        {
            SetValue(QcExportPDFSettingsListProperty, value);
        }
    }

    public ExportPDFSettingsModel SelQcExportPDFSettings
    {
        get
        {
            return (ExportPDFSettingsModel)GetValue(SelQcExportPDFSettingsProperty);
        }
        set
        {
            SetValue(SelQcExportPDFSettingsProperty, value);
        }
    }

    /// <summary>
    /// The property shares its name with its key type GlobalPriority. In type positions, such as
    /// the cast in SelGlobalPriority, the name still resolves to the enum type.
    /// </summary>
    public Dictionary<GlobalPriority, string> GlobalPriority
    {
        get
        {
            return (Dictionary<GlobalPriority, string>)GetValue(GlobalPriorityProperty);
        }
        set
        {
            SetValue(GlobalPriorityProperty, value);
        }
    }

    /// <summary>
    /// The stored value is converted to an integer first and then cast to the enum. A stored value
    /// whose underlying number is 2 reads back as (GlobalPriority)2, whether it was stored as the
    /// enum or as a plain number.
    /// </summary>
    public GlobalPriority SelGlobalPriority
    {
        get
        {
            return (GlobalPriority)Conversions.ToInteger(GetValue(SelGlobalPriorityProperty));
        }
        set
        {
            SetValue(SelGlobalPriorityProperty, value);
        }
    }

    public bool StartRemote
    {
        get
        {
            return Conversions.ToBoolean(GetValue(StartRemoteProperty));
        }
        set
        {
            SetValue(StartRemoteProperty, value);
        }
    }

    public string AuthenticationButtonLabel
    {
        get
        {
            return Conversions.ToString(GetValue(AuthenticationButtonLabelProperty));
        }
        set
        {
            SetValue(AuthenticationButtonLabelProperty, value);
        }
    }

    public string APSUserInformation
    {
        get
        {
            return Conversions.ToString(GetValue(APSUserInformationProperty));
        }
        set
        {
            SetValue(APSUserInformationProperty, value);
        }
    }

    public bool IsVersionLimit
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IsVersionLimitProperty));
        }
        set
        {
            SetValue(IsVersionLimitProperty, value);
        }
    }

    /// <summary>
    /// Read back through Conversions.ToInteger, so a binding that stores a numeric value of another
    /// type still yields an int here.
    /// </summary>
    public int MaxSolvedProjectsToKeep
    {
        get
        {
            return Conversions.ToInteger(GetValue(MaxSolvedProjectsToKeepProperty));
        }
        set
        {
            SetValue(MaxSolvedProjectsToKeepProperty, value);
        }
    }

    public APSHub SelHub
    {
        get
        {
            return (APSHub)GetValue(SelHubProperty);
        }
        set
        {
            SetValue(SelHubProperty, value);
        }
    }

    public APSProject SelProject
    {
        get
        {
            return (APSProject)GetValue(SelProjectProperty);
        }
        set
        {
            SetValue(SelProjectProperty, value);
        }
    }

    public APSFolder SelFolder
    {
        get
        {
            return (APSFolder)GetValue(SelFolderProperty);
        }
        set
        {
            SetValue(SelFolderProperty, value);
        }
    }

    public bool DisableBackupGarberenXML
    {
        get
        {
            return Conversions.ToBoolean(GetValue(DisableBackupGarberenXMLProperty));
        }
        set
        {
            SetValue(DisableBackupGarberenXMLProperty, value);
        }
    }

    public bool IncludeNonRevitFileInACCUpload
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IncludeNonRevitFileInACCUploadProperty));
        }
        set
        {
            SetValue(IncludeNonRevitFileInACCUploadProperty, value);
        }
    }

    public string ServerAdministratorEmail
    {
        get
        {
            return Conversions.ToString(GetValue(ServerAdministratorEmailProperty));
        }
        set
        {
            SetValue(ServerAdministratorEmailProperty, value);
        }
    }

    public string UserName
    {
        get
        {
            return Conversions.ToString(GetValue(UserNameProperty));
        }
        set
        {
            SetValue(UserNameProperty, value);
        }
    }

    public bool AutoLogin
    {
        get
        {
            return Conversions.ToBoolean(GetValue(AutoLoginProperty));
        }
        set
        {
            SetValue(AutoLoginProperty, value);
        }
    }

    public string AutoLoginExecutable
    {
        get
        {
            return Conversions.ToString(GetValue(AutoLoginExecutableProperty));
        }
        set
        {
            SetValue(AutoLoginExecutableProperty, value);
        }
    }

    public bool IncludeGarberenXML
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IncludeGarberenXMLProperty));
        }
        set
        {
            SetValue(IncludeGarberenXMLProperty, value);
        }
    }

    public bool IncludeUserXML
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IncludeUserXMLProperty));
        }
        set
        {
            SetValue(IncludeUserXMLProperty, value);
        }
    }

    public bool IncludeHistoryXML
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IncludeHistoryXMLProperty));
        }
        set
        {
            SetValue(IncludeHistoryXMLProperty, value);
        }
    }

    public bool IncludeConnectDb
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IncludeConnectDbProperty));
        }
        set
        {
            SetValue(IncludeConnectDbProperty, value);
        }
    }

    public bool IsXrayInstalled
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IsXrayInstalledProperty));
        }
        set
        {
            SetValue(IsXrayInstalledProperty, value);
        }
    }

    public UnitViewModel CenterLabelMaxObjectExtents
    {
        get
        {
            return (UnitViewModel)GetValue(CenterLabelMaxObjectExtentsProperty);
        }
        set
        {
            SetValue(CenterLabelMaxObjectExtentsProperty, value);
        }
    }

    public UnitViewModel GroupLabelsMaxObjectDistance
    {
        get
        {
            return (UnitViewModel)GetValue(GroupLabelsMaxObjectDistanceProperty);
        }
        set
        {
            SetValue(GroupLabelsMaxObjectDistanceProperty, value);
        }
    }

    /// <summary>
    /// When the Window gets closed, clear its data context.
    /// </summary>
    /// <param name="sender">This is the window that is closing.</param>
    /// <param name="e">This is the empty arguments for the Window closing.</param>
    private void Window_Closed(object sender, EventArgs e)
    {
        // Clearing the data context detaches every binding in the closed window from its source
        // object, so the window no longer reads or updates that object.
        DataContext = null;
    }

    /// <summary>
    /// Handle parsing of the folder into the Settings
    /// </summary>
    /// <param name="sender">sender</param>
    /// <param name="e">e</param>
    private void DispatchQueue_Click(object sender, RoutedEventArgs e)
    {
        // The WinForms folder picker is used from WPF here. DispatchQueue changes only on OK, so
        // Cancel or closing the picker keeps the previous path.
        Logger.LogDebug($"{nameof(Settings)}.{nameof(DispatchQueue_Click)}");
        var dlg = new System.Windows.Forms.FolderBrowserDialog();
        if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            DispatchQueue = dlg.SelectedPath;
    }

    /// <summary>
    /// Handle parsing of the folder into the Settings
    /// </summary>
    /// <param name="sender">sender</param>
    /// <param name="e">e</param>
    private void DefaultJobLocation_Click(object sender, RoutedEventArgs e)
    {
        // Same pattern as DispatchQueue_Click: DefaultJobLocation is overwritten only when the
        // user confirms a folder.
        Logger.LogDebug($"{nameof(Settings)}.{nameof(DefaultJobLocation_Click)}");
        var dlg = new System.Windows.Forms.FolderBrowserDialog();
        if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            DefaultJobLocation = dlg.SelectedPath;
    }

    /// <summary>
    /// Handle parsing of the Xray database file into the Settings
    /// </summary>
    /// <param name="sender">sender</param>
    /// <param name="e">e</param>
    private void XrayDatabase_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(Settings)}.{nameof(XrayDatabase_Click)}");
        // The filter limits the picker to .s3db files, and the chosen full path is written
        // straight into ProjectSettings.XrayDatabase.
        var dlg = new System.Windows.Forms.OpenFileDialog();
        dlg.Title = @"Browse for Pipeline Connect Database";
        dlg.Filter = @"S3DB files (*.s3db)|*.s3db";
        FileInfo fi;
        // Browsing starts in the folder of the current database, or beside the garberen file when
        // none is set.
        if (!string.IsNullOrEmpty(ProjectSettings.XrayDatabase))
            fi = new FileInfo(ProjectSettings.XrayDatabase);
        else
        {
            fi = new FileInfo(lspecFile);
        }

        // FileInfo needs no existing file, but Directory must not be null, so both paths need a
        // folder part. For a stored path ending in Jobs\A\data.s3db, browsing opens in Jobs\A.
        dlg.InitialDirectory = fi.Directory.FullName;
        // On Cancel the stored database path is left as it was.
        if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            ProjectSettings.XrayDatabase = dlg.FileName;
    }

    /// <summary>
    /// Get the latest project files.
    /// </summary>
    public void RefreshProjectFiles()
    {
        Logger.LogDebug($"{nameof(Settings)}.{nameof(RefreshProjectFiles)}");
        // Reads the project files from the garberen file named by lspecFile. The result is wrapped
        // in a new collection, so any row objects the grid held before are dropped.
        ProjectFiles = new ObservableCollection<RevitProjectFile>(GarbeRenXml.GetRevitProjectFiles(lspecFile));
    }

    /// <summary>
    /// Get the latest solve routines, ordered by their sort order.
    /// </summary>
    public void RefreshSolveRoutines()
    {
        Logger.LogDebug($"{nameof(Settings)}.{nameof(RefreshSolveRoutines)}");
        // OrderBy is stable, so routines with equal SortOrder keep the order the file returned.
        // For example, sort orders 3, 1, 2 come out as 1, 2, 3.
        IList<RevitSolveRoutine> solveRoutines = SettingTools.GetSolveRoutines(lspecFile);
        SolveRoutines = new ObservableCollection<RevitSolveRoutine>(solveRoutines.OrderBy(sr => sr.SortOrder));
    }

    /// <summary>
    ///     Gets the latest lot job sheet sets.
    /// </summary>
    /// <param name="action"></param>
    public void RefreshLotJobSheetSets(string action = "")
    {
        Logger.LogDebug($"{nameof(Settings)}.{nameof(RefreshLotJobSheetSets)}");
        // Unlike the two refreshes above, this one reads from the Revit document doc rather than
        // lspecFile.
        LotJobSheetSets =
            new ObservableCollection<LotJobSheetSet>(SettingTools.GetLotJobSheetSets(doc));
        // vsslist points at the same collection instance as LotJobSheetSets. Each refresh replaces
        // both together, which AddLotJobSheetSet relies on when it passes vsslist to its dialog.
        vsslist = LotJobSheetSets;
    }

    #region Project Files

    /// <summary>
    /// On mouse double click, open the edit table window for Project Files
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void ProjectFiles_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug($"{nameof(Settings)}.{nameof(ProjectFiles_MouseDoubleClick)}");
        try
        {
            // SelectedItem can be null, or a grid placeholder row. The type pattern below passes
            // only a real RevitProjectFile to the editor.
            object selectedRow = ((DataGrid)sender).SelectedItem;
            if (selectedRow is RevitProjectFile view)
                EditProjectFile(view);
        }
        catch (Exception exc)
        {
            // Failures here are logged as warnings only; the user sees no dialog for them.
            Logger.LogWarning(exc);
        }
    }

    /// <summary>
    /// Open the edit dialog for the selected Project File
    /// </summary>
    /// <param name="rpf"></param>
    private void EditProjectFile(RevitProjectFile rpf)
    {
        Logger.LogDebug($"{nameof(Settings)}.{nameof(EditProjectFile)}");
        try
        {
            // The dialog receives both the garberen file path and the original row, while edits go
            // into the separate copy set on tmpProjectFile below.
            var projFileEdit =
                new EditProjectFile
                {
                    lspecFile = lspecFile,
                    OriginalProjectFile = rpf
                };
            // Copies every field of the row into a new object, so edits in the dialog leave the
            // grid row untouched until the save succeeds. Cancel therefore needs no rollback.
            var editProjectFile = new GarbeRen.Common.Models.RevitProjectFile(rpf.SolveOrder, rpf.FileName, rpf.SolvedFileName, rpf.Rule, rpf.DontMirror, rpf.GUID, rpf.ProjectId, rpf.FolderId, rpf.RevitProjectGuid, rpf.RevitModelGuid);
            projFileEdit.tmpProjectFile = editProjectFile;
            if (projFileEdit.ShowDialog() == true)
            {
                // The entry to update is identified by the original row's GUID, and the edited
                // copy is written from the dialog's own lspecFile value.
                SettingTools.EditProjectFile(projFileEdit.lspecFile, projFileEdit.tmpProjectFile, rpf.GUID);
                // Reloading from the file replaces the collection, so the grid shows the saved
                // state rather than the edited copy.
                RefreshProjectFiles();
            }
        }
        catch(Exception ex)
        {
            // Unlike the double-click handler, failures while editing show an error dialog to the
            // user and are logged at error level.
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing project file");
            Logger.LogError(nameof(EditProjectFile), ex);
        }
    }
    #endregion

    #region LotJobSheetSet

    /// <summary>
    /// On mouse double click, open the edit table window for LotJobSheetSet
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void LotJobSheetSet_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug($"{nameof(Settings)}.{nameof(LotJobSheetSet_MouseDoubleClick)}");
        try
        {
            object selectedRow = ((DataGrid)sender).SelectedItem;
            // Only the type is checked here. EditLotJobSheetSet reads the selection from
            // dgLotJobSheetSets itself, so this handler assumes the sender is that grid.
            if (((DataGrid)sender).SelectedItem is LotJobSheetSet)
                EditLotJobSheetSet();
        }
        catch (Exception exc)
        {
            Logger.LogWarning(exc);
        }
    }
    /// <summary>
    /// Adds a new lot job sheet set through a dialog and saves it into the document. It refreshes
    /// first, so the dialog receives the current vsslist for its choices.
    /// </summary>
    private void AddLotJobSheetSet()
    {
        Logger.LogDebug($"{nameof(Settings)}.{nameof(AddLotJobSheetSet)}");
        RefreshLotJobSheetSets();
        try
        {
            // A null OriginalLotJobSheetSet marks the dialog as adding rather than editing. The
            // garberen file is resolved from doc here rather than taken from lspecFile.
            var lotJobSheet = new AddLotJobSheetSet(doc, vsslist) { lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc), OriginalLotJobSheetSet = null};
            var newLotJobSheet = new LotJobSheetSet();
            // The new item starts from the values the dialog exposes on OriginalOpt, and is handed
            // back to the dialog as tmpLotJobSheetSet.
            newLotJobSheet.IsChecked = lotJobSheet.OriginalOpt.IsChecked;
            newLotJobSheet.Rule = lotJobSheet.OriginalOpt.Rule;
            newLotJobSheet.ViewSheetSet = lotJobSheet.OriginalOpt.ViewSheetSet;
            newLotJobSheet.ExportPDFSettingsModel = lotJobSheet.OriginalOpt.ExportPDFSettingsModel;
            lotJobSheet.tmpLotJobSheetSet = newLotJobSheet;
            if (lotJobSheet.ShowDialog() == true)
            {
                // After OK, the values come from EditOpt instead. ViewSheetSet is taken from the
                // chosen ViewSheetSetModel, so the two fields on the new item refer to the same
                // sheet set.
                newLotJobSheet.IsChecked = lotJobSheet.EditOpt.IsChecked;
                newLotJobSheet.Rule = lotJobSheet.EditOpt.Rule;
                newLotJobSheet.ViewSheetSet = lotJobSheet.EditOpt.ViewSheetSetModel.ViewSheetSet;
                newLotJobSheet.ViewSheetSetModel = lotJobSheet.EditOpt.ViewSheetSetModel;
                newLotJobSheet.ExportPDFSettingsModel = lotJobSheet.EditOpt.ExportPDFSettingsModel;

                if (Operators.CompareString(newLotJobSheet.ViewSheetSet.Name, "", false) == 0)
                {
                }

                // SaveLotJobSheetSets takes a list, so the single new item is wrapped in a
                // one-element list.
                var saveItem = new List<LotJobSheetSet> {newLotJobSheet};
                SettingTools.SaveLotJobSheetSets(doc, saveItem);

                // Refreshing rebuilds LotJobSheetSets and vsslist from the document, so the grid
                // shows the newly saved set.
                RefreshLotJobSheetSets();
            }
        }
        catch (Exception ex)
        {
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("adding lot job sheet set");

            Logger.LogError(nameof(AddLotJobSheetSet), ex);
        }
    }

    /// <summary>
    /// Open the edit dialog for the selected LotJobSheetSet
    /// </summary>
    private void EditLotJobSheetSet()
    {
        Logger.LogDebug($"{nameof(Settings)}.{nameof(EditLotJobSheetSet)}");

        // The garberen file is resolved from the document each time the dialog opens.
        var lotJobSheetView = new EditLotJobSheetSet(doc);
        lotJobSheetView.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
        // The cast relies on the caller having checked that the grid's selected item is a
        // LotJobSheetSet.
        lotJobSheetView.OriginalOpt = (LotJobSheetSet)dgLotJobSheetSets.SelectedItem;
        // Only Rule, ViewSheetSet and the PDF settings are copied into the edit object; IsChecked
        // starts at the LotJobSheetSet default. EditOpt and editLotJobSheet are the same instance
        // from here on.
        var editLotJobSheet = new LotJobSheetSet();
        editLotJobSheet.Rule = lotJobSheetView.OriginalOpt.Rule;
        editLotJobSheet.ViewSheetSet = lotJobSheetView.OriginalOpt.ViewSheetSet;
        editLotJobSheet.ExportPDFSettingsModel = lotJobSheetView.OriginalOpt.ExportPDFSettingsModel;
        lotJobSheetView.EditOpt = editLotJobSheet;

        // With no stored PDF settings, the dialog's first list entry becomes the default. The list
        // must hold at least one entry here, or the index throws and the double-click handler logs
        // it as a warning.
        if (lotJobSheetView.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings == null)
        {
            lotJobSheetView.EditOpt.ExportPDFSettingsModel = lotJobSheetView.ExportPDFSettingsList[0];
        }
        else
        {
            // The match is by settings Name, so EditOpt points at the matching entry of the
            // dialog's own list rather than the stored object. If the original is named like the
            // entry at index 2, that entry is used. With no match, EditOpt keeps the original's
            // model.
            IEnumerable<ExportPDFSettingsModel> ps = lotJobSheetView.ExportPDFSettingsList.Where( 
                ps => ps.ExportPDFSettings.Name == lotJobSheetView.OriginalOpt.ExportPDFSettingsModel.ExportPDFSettings.Name );

            if (ps.Count() > 0)
                lotJobSheetView.EditOpt.ExportPDFSettingsModel = ps.ElementAtOrDefault(0);
        }

        // On OK, the original grid row is updated in place: it is marked checked and given the
        // edited PDF settings and rule.
        if (lotJobSheetView.ShowDialog() == true)
        {
            lotJobSheetView.OriginalOpt.IsChecked = true;
            lotJobSheetView.OriginalOpt.ExportPDFSettingsModel = lotJobSheetView.EditOpt.ExportPDFSettingsModel;
            lotJobSheetView.OriginalOpt.Rule = lotJobSheetView.EditOpt.Rule;

            var saveItem = new List<LotJobSheetSet>();
            // The item saved is editLotJobSheet, the same object the dialog received as EditOpt,
            // so it carries whatever the dialog wrote into EditOpt.
            saveItem.Add(editLotJobSheet);
            SettingTools.SaveLotJobSheetSets(doc, saveItem);

            // The refresh replaces the whole collection from the document, so the in-place changes
            // to OriginalOpt above are replaced by the reloaded rows.
            RefreshLotJobSheetSets();
        }
    }

    #endregion
}
