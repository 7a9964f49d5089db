/*
 * Holds the bindable state of the Settings window: dependency properties with their CLR wrappers,
 * the Revit document and settings-file fields, and the controls connected from XAML. The window's
 * refresh methods load lists from the document and the settings XML into these properties, and its
 * save and command methods read them back and write them to the document or the file. The
 * solve-view properties depend on one another: RefreshViewSettings assigns
 * OriginalSolveViewGroups, SolveViewGroups and SolveViews before PrimarySolveView, whose change
 * callback then flags the matching view in each group. SaveViewSettings later stores
 * PrimarySolveView and SolveViewGroups back into the document.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using ComboBox = System.Windows.Controls.ComboBox;

namespace GarbeRen.Revit.Views;

public partial class Settings : Window, IComponentConnector, IStyleConnector
{
    /// <summary>
    /// Properties registered without metadata hold the type default until assigned: null for
    /// reference types, false for bool and 0 for int. No callback runs when they change.
    /// </summary>
    public static readonly DependencyProperty ErrorMessageProperty =
        DependencyProperty.Register("ErrorMessage", typeof(string), typeof(Settings));

    /// <summary>
    /// Stored as a boxed bool; passing SetValue null or a value of another type throws an
    /// ArgumentException and stores nothing.
    /// </summary>
    public static readonly DependencyProperty IsProjectInfoEditableProperty =
        DependencyProperty.Register("IsProjectInfoEditable", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty DispatchQueueProperty =
        DependencyProperty.Register("DispatchQueue", typeof(string), typeof(Settings));

    public static readonly DependencyProperty DefaultJobLocationProperty =
        DependencyProperty.Register("DefaultJobLocation", typeof(string), typeof(Settings));

    /// <summary>
    /// Unlike most registrations here this field is not readonly; the DefaultNotifyEmailAddress
    /// wrapper reads it on every access, so the field has to keep referring to this registration.
    /// </summary>
    public static DependencyProperty DefaultNotifyEmailAddressProperty =
        DependencyProperty.Register("DefaultNotifyEmailAddress", typeof(string), typeof(Settings));

    /// <summary>
    /// Holds a single ProjectSettings object; changing that object's own members is not a change of
    /// this property and raises no property change here.
    /// </summary>
    public static readonly DependencyProperty ProjectSettingsProperty =
        DependencyProperty.Register("ProjectSettings", typeof(ProjectSettings), typeof(Settings));

    public static readonly DependencyProperty CleanUpSettingsProperty =
        DependencyProperty.Register("CleanUpSettings", typeof(CleanUpSettings), typeof(Settings));

    /// <summary>
    /// Assigning a new collection raises a property change, while adding or removing items is
    /// reported only through the ObservableCollection's own notifications.
    /// </summary>
    public static readonly DependencyProperty ViewTextParametersProperty =
        DependencyProperty.Register("ViewTextParameters", typeof(ObservableCollection<Parameter>),
            typeof(Settings));

    public static readonly DependencyProperty ViewYesNoParametersProperty =
        DependencyProperty.Register("ViewYesNoParameters", typeof(ObservableCollection<Parameter>),
            typeof(Settings));

    public static readonly DependencyProperty TextNoteTypesProperty =
        DependencyProperty.Register("TextNoteTypes", typeof(ObservableCollection<TextNoteType>),
            typeof(Settings));

    public static readonly DependencyProperty OptionLabelTextTypeProperty =
        DependencyProperty.Register("OptionLabelTextType", typeof(TextNoteType), typeof(Settings));

    /// <summary>
    /// Typed as the general Revit Element, so SetValue accepts any element here, not only
    /// line-style elements.
    /// </summary>
    public static readonly DependencyProperty LineStylesProperty =
        DependencyProperty.Register("LineStyles", typeof(ObservableCollection<Element>), typeof(Settings));

    public static readonly DependencyProperty OptionLabelLineStyleProperty =
        DependencyProperty.Register("OptionLabelLineStyle", typeof(Element), typeof(Settings));

    /// <summary>
    /// Registered under the name OriginalolveViewGroups; the OriginalSolveViewGroups wrapper goes
    /// through this field, so code that uses the wrapper reaches this property whatever string was
    /// registered.
    /// </summary>
    public static readonly DependencyProperty OriginalSolveViewGroupsProperty =
        DependencyProperty.Register("OriginalolveViewGroups", typeof(ObservableCollection<ViewGroup>),
            typeof(Settings));

    public static readonly DependencyProperty OriginalExportIFCViewGroupsProperty =
        DependencyProperty.Register("OriginalExportIFCViewGroups", typeof(ObservableCollection<ViewGroup>),
            typeof(Settings));

    /// <summary>
    /// SaveViewSettings and the create-default-view command both pass this collection's current
    /// contents to SaveViewGroups, which is how edits to its groups reach the document.
    /// </summary>
    public static readonly DependencyProperty SolveViewGroupsProperty =
        DependencyProperty.Register("SolveViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(Settings));

    /// <summary>
    /// Filled from GetSolveViews(doc, false), while the groups are built from GetSolveViews(doc,
    /// true); RefreshViewSettings picks PrimarySolveView from this list.
    /// </summary>
    public static readonly DependencyProperty SolveViewsProperty =
        DependencyProperty.Register("SolveViews", typeof(ObservableCollection<ViewModel>), typeof(Settings));

    /// <summary>
    /// This is the only property here with change metadata. Setting it, from code or through a
    /// binding, runs OnPrimarySolveViewChanged.
    /// </summary>
    public static readonly DependencyProperty PrimarySolveViewProperty = DependencyProperty.Register(
        nameof(PrimarySolveView),
        typeof(ViewModel),
        typeof(Settings),
        new FrameworkPropertyMetadata(OnPrimarySolveViewChanged)
    );

    public static readonly DependencyProperty ExportIFCViewGroupsProperty =
        DependencyProperty.Register("ExportIFCViewGroups", typeof(ObservableCollection<ViewGroup>),
            typeof(Settings));

    public static readonly DependencyProperty Export3DViewsProperty =
        DependencyProperty.Register("Export3DViews", typeof(ObservableCollection<ViewModel>), typeof(Settings));

    public static readonly DependencyProperty ProjectViewsProperty =
        DependencyProperty.Register("ProjectViews", typeof(ObservableCollection<ViewModel>), typeof(Settings));

    public static readonly DependencyProperty PurgeAfterSolveProperty =
        DependencyProperty.Register("PurgeAfterSolve", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty PreserveWorksetsProperty =
        DependencyProperty.Register("PreserveWorksets", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty LotJobSheetSetsProperty =
        DependencyProperty.Register("LotJobSheetSets", typeof(ObservableCollection<LotJobSheetSet>),
            typeof(Settings));

    /// <summary>
    /// Registered under the name FilteredViewSheetSets; that string, not the field name, is the
    /// name the property system knows it by.
    /// </summary>
    public static readonly DependencyProperty FilteredLotJobSheetSetsProperty =
        DependencyProperty.Register("FilteredViewSheetSets", typeof(ObservableCollection<LotJobSheetSet>),
            typeof(Settings));

    public static readonly DependencyProperty SelLotJobSheetSetProperty =
        DependencyProperty.Register("SelLotJobSheetSet", typeof(LotJobSheetSet), typeof(Settings));

    public static readonly DependencyProperty RefPlaneSubCatsProperty =
        DependencyProperty.Register("RefPlaneSubCats", typeof(ObservableCollection<CategoryModel>),
            typeof(Settings));

    public static readonly DependencyProperty SelRefPlaneSubCatProperty =
        DependencyProperty.Register("SelRefPlaneSubCat", typeof(CategoryModel), typeof(Settings));

    public static readonly DependencyProperty IsSelectedOptionsListFamilyLoadedProperty =
        DependencyProperty.Register("IsSelectedOptionsListFamilyLoaded", typeof(bool), typeof(Settings));

    /// <summary>
    /// Read by CreateDefaultPrimarySolveViewCommand_CanExecute, which disables the create command
    /// while this is true. It starts false, and the create command sets it to true once the view is
    /// made.
    /// </summary>
    public static readonly DependencyProperty DefaultPrimarySolveViewExistProperty =
        DependencyProperty.Register("DefaultPrimarySolveViewExist", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty ProjectFilesProperty =
        DependencyProperty.Register("ProjectFiles", typeof(ObservableCollection<RevitProjectFile>),
            typeof(Settings));

    /// <summary>
    /// After each add, edit, delete, enable or disable of a routine, RefreshSolveRoutines is called
    /// following the write to the settings file.
    /// </summary>
    public static readonly DependencyProperty SolveRoutinesProperty =
        DependencyProperty.Register("SolveRoutines", typeof(ObservableCollection<RevitSolveRoutine>),
            typeof(Settings));

    /// <summary>
    /// CheckAllProjectDetails walks every category and its Entries with no null check, so this must
    /// be assigned before the check-all and uncheck-all buttons are used.
    /// </summary>
    public static readonly DependencyProperty ProjectDetailsProperty =
        DependencyProperty.Register("ProjectDetails", typeof(ObservableCollection<ProjectDetailsCategory>),
            typeof(Settings));

    public static readonly DependencyProperty LotExcludeFoldersProperty =
        DependencyProperty.Register("LotExcludeFolders", typeof(ObservableCollection<DirectoryInfo>),
            typeof(Settings));

    /// <summary>
    /// FileInfo objects cache file attributes from their first read, so existence or size taken
    /// from them can be stale until they are refreshed.
    /// </summary>
    public static readonly DependencyProperty LotExcludeFilesAndFoldersProperty =
        DependencyProperty.Register("LotExcludeFilesAndFolders", typeof(ObservableCollection<FileInfo>),
            typeof(Settings));

    public static readonly DependencyProperty PostLotExcludeFilesAndFoldersProperty =
        DependencyProperty.Register("PostLotExcludeFilesAndFolders", typeof(ObservableCollection<FileInfo>),
            typeof(Settings));

    public static readonly DependencyProperty CombinedPostLotExcludeFilesAndFoldersProperty =
        DependencyProperty.Register("CombinedPostLotExcludeFilesAndFolders",
            typeof(ObservableCollection<FileInfo>), typeof(Settings));

    public static readonly DependencyProperty PostLotExcludeAllCheckedProperty =
        DependencyProperty.Register("PostLotExcludeAllChecked", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty PostLotSelectAllCheckedProperty =
        DependencyProperty.Register("PostLotSelectAllChecked", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty PostLotProjectFileCheckedProperty =
        DependencyProperty.Register("PostLotProjectFileChecked", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty PostLotSheetsFileCheckedProperty =
        DependencyProperty.Register("PostLotSheetsFileChecked", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty PostLotXMLFileCheckedProperty =
        DependencyProperty.Register("PostLotXMLFileChecked", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty PostLotExcludeNoneCheckedProperty =
        DependencyProperty.Register("PostLotExcludeNoneChecked", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty GlobalExportPDFSettingsListProperty =
        DependencyProperty.Register("GlobalExportPDFSettingsList",
            typeof(ObservableCollection<ExportPDFSettingsModel>), typeof(Settings));

    /// <summary>
    /// Registered under the name GlobalViewSheetSetList; that string, not the field name, is the
    /// name the property system knows it by.
    /// </summary>
    public static readonly DependencyProperty GlobalViewSheetSetProperty =
        DependencyProperty.Register("GlobalViewSheetSetList", typeof(ObservableCollection<LotJobSheetSet>),
            typeof(Settings));

    public static DependencyProperty GlobalExportPDFSettingsModelProperty =
        DependencyProperty.Register("GlobalExportPDFSettingsModel", typeof(ExportPDFSettingsModel),
            typeof(Settings));

    public static readonly DependencyProperty QcViewSheetSetListProperty =
        DependencyProperty.Register("QcViewSheetSetList", typeof(ObservableCollection<ViewSheetSetModel>),
            typeof(Settings));

    public static readonly DependencyProperty SelQcViewSheetSetProperty =
        DependencyProperty.Register("SelQcViewSheetSet", typeof(ViewSheetSetModel), typeof(Settings));

    public static readonly DependencyProperty QcExportPDFSettingsListProperty =
        DependencyProperty.Register("QcExportPDFSettingsList", typeof(ObservableCollection<ExportPDFSettingsModel>),
            typeof(Settings));

    public static readonly DependencyProperty SelQcExportPDFSettingsProperty =
        DependencyProperty.Register("SelQcExportPDFSettings", typeof(ExportPDFSettingsModel), typeof(Settings));

    /// <summary>
    /// Maps GlobalPriority values to strings. A Dictionary raises no change notifications, so
    /// entries added after assignment are not reported to bindings; assign a new dictionary
    /// instead.
    /// </summary>
    public static DependencyProperty GlobalPriorityProperty =
        DependencyProperty.Register("GlobalPriority", typeof(Dictionary<GarbeRen.Common.GlobalPriority, string>),
            typeof(Settings));

    /// <summary>
    /// As an enum-typed property it starts at the GlobalPriority value whose number is 0.
    /// </summary>
    public static DependencyProperty SelGlobalPriorityProperty =
        DependencyProperty.Register("SelGlobalPriority", typeof(GarbeRen.Common.GlobalPriority), typeof(Settings));

    public static DependencyProperty StartRemoteProperty =
        DependencyProperty.Register("StartRemote", typeof(bool), typeof(Settings));

    /// <summary>
    /// Holds Login or Logout as last computed by SetAuthenticationButtonLabel from the current
    /// OAuth user; call that method again after signing in or out to refresh it.
    /// </summary>
    public static readonly DependencyProperty
        AuthenticationButtonLabelProperty = DependencyProperty.Register("AuthenticationButtonLabel",
            typeof(string), typeof(Settings));

    /// <summary>
    /// Filled by SetUserInformation with the result of APSTools.GetUserInformation.
    /// </summary>
    public static readonly DependencyProperty
        APSUserInformationProperty = DependencyProperty.Register("APSUserInformation", typeof(string),
            typeof(Settings));

    public static readonly DependencyProperty IsVersionLimitProperty =
        DependencyProperty.Register("IsVersionLimit", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty MaxSolvedProjectsToKeepProperty =
        DependencyProperty.Register("MaxSolvedProjectsToKeep", typeof(int), typeof(Settings));

    public static readonly DependencyProperty SelHubProperty =
        DependencyProperty.Register("SelHub", typeof(APSHub), typeof(Settings));

    public static readonly DependencyProperty SelProjectProperty =
        DependencyProperty.Register("SelProject", typeof(APSProject), typeof(Settings));

    public static readonly DependencyProperty SelFolderProperty =
        DependencyProperty.Register("SelFolder", typeof(APSFolder), typeof(Settings));

    public static readonly DependencyProperty DisableBackupGarberenXMLProperty =
        DependencyProperty.Register("DisableBackupGarberenXML", typeof(bool), typeof(Settings));
    
    public static readonly DependencyProperty IncludeNonRevitFileInACCUploadProperty =
        DependencyProperty.Register("IncludeNonRevitFileInACCUpload", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty ServerAdministratorEmailProperty =
        DependencyProperty.Register("ServerAdministratorEmail", typeof(string), typeof(Settings));

    #region Auto Login Credentials Properties
    public static readonly DependencyProperty UserNameProperty =
        DependencyProperty.Register("UserName", typeof(string), typeof(Settings));

    public static readonly DependencyProperty AutoLoginProperty =
        DependencyProperty.Register("AutoLogin", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty AutoLoginExecutableProperty =
        DependencyProperty.Register("AutoLoginExecutable", typeof(string), typeof(Settings));
    #endregion
    
    #region Include in Cloud XML Properties
    public static readonly DependencyProperty IncludeGarberenXMLProperty =
        DependencyProperty.Register("IncludeGarberenXML", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty IncludeUserXMLProperty =
        DependencyProperty.Register("IncludeUserXML", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty IncludeHistoryXMLProperty =
        DependencyProperty.Register("IncludeHistoryXML", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty IncludeConnectDbProperty =
        DependencyProperty.Register("IncludeConnectDb", typeof(bool), typeof(Settings));
    #endregion

    public static readonly DependencyProperty IsXrayInstalledProperty =
        DependencyProperty.Register("IsXrayInstalled", typeof(bool), typeof(Settings));

    public static readonly DependencyProperty CenterLabelMaxObjectExtentsProperty =
        DependencyProperty.Register("CenterLabelMaxObjectExtents", typeof(UnitViewModel), typeof(Settings));

    public static readonly DependencyProperty GroupLabelsMaxObjectDistanceProperty =
        DependencyProperty.Register("GroupLabelsMaxObjectDistance", typeof(UnitViewModel), typeof(Settings));

    /// <summary>
    /// Path of the settings XML. RefreshViewSettings loads it through GetXdoc, the solve-routine
    /// and project-file commands pass it to SettingTools, and the edit dialogs get it copied in
    /// before they open. The lot job sheet set dialog instead gets its path from
    /// GarbeRenDefaults.GetGarbeRenXML(doc).
    /// </summary>
    public string lspecFile;
    /// <summary>
    /// The Revit document that the settings methods read and change; the transactions,
    /// SaveElemIdProjectSetting and SaveViewGroups calls all target it, and it is passed to the
    /// edit dialogs.
    /// </summary>
    private Document doc;
    private ObservableCollection<LotJobSheetSet> vsslist;
    private Autodesk.Revit.UI.UIApplication uiApp;

    /// <summary>
    /// These named elements are assigned when the XAML is connected through IComponentConnector,
    /// and they are null before that.
    /// </summary>
    internal TabControl tabs;
    internal DataGrid dgExport3DViews;
    /// <summary>
    /// EditProjectFile_CanExecute enables editing only while exactly one row of this grid is
    /// selected.
    /// </summary>
    internal DataGrid dgProjectFiles;
    /// <summary>
    /// Editing needs exactly one selected row, while delete, enable and disable need at least one.
    /// These commands cast each selected item to RevitSolveRoutine, so the grid's rows must be of
    /// that type.
    /// </summary>
    internal DataGrid dgSolveRoutines;
    internal TreeView tvProjectDetails;
    /// <summary>
    /// The double-click handler casts SelectedItem to LotJobSheetSet, the delete method reads
    /// IsChecked, Rule, ViewSheetSet and ExportPDFSettingsModel from the selected row by name, and
    /// the load handler casts every ItemsSource item.
    /// </summary>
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
    internal ComboBox cboQcViewSheetSet;
    internal ComboBox cboQcExportPDFSettings;
    private bool _contentLoaded;

    /// <summary>
    /// Bindings and XAML set dependency properties through SetValue directly and bypass these CLR
    /// wrappers. Logic added to a getter or setter here will not run for them. Put such logic in a
    /// property-changed callback, as PrimarySolveView does.
    /// </summary>
    public string ErrorMessage
    {
        get { return (string)GetValue(ErrorMessageProperty); }
        set { SetValue(ErrorMessageProperty, value); }
    }

    public bool IsProjectInfoEditable
    {
        // The unboxing cast cannot fail, because the registration fixes the stored type to bool
        // and its default is false rather than null.
        get { return (bool)GetValue(IsProjectInfoEditableProperty); }
        set { SetValue(IsProjectInfoEditableProperty, value); }
    }

    public string DispatchQueue
    {
        get { return (string)GetValue(DispatchQueueProperty); }
        set { SetValue(DispatchQueueProperty, value); }
    }

    public string DefaultJobLocation
    {
        get { return (string)GetValue(DefaultJobLocationProperty); }
        set { SetValue(DefaultJobLocationProperty, value); }
    }

    public string DefaultNotifyEmailAddress
    {
        get { return (string)GetValue(DefaultNotifyEmailAddressProperty); }
        set { SetValue(DefaultNotifyEmailAddressProperty, value); }
    }

    public ProjectSettings ProjectSettings
    {
        get { return (ProjectSettings)GetValue(ProjectSettingsProperty); }
        set { SetValue(ProjectSettingsProperty, value); }
    }

    public CleanUpSettings CleanUpSettings
    {
        get { return (CleanUpSettings)GetValue(CleanUpSettingsProperty); }
        set { SetValue(CleanUpSettingsProperty, value); }
    }

    public ObservableCollection<Parameter> ViewTextParameters
    {
        get { return (ObservableCollection<Parameter>)GetValue(ViewTextParametersProperty); }
        set { SetValue(ViewTextParametersProperty, value); }
    }

    public ObservableCollection<Parameter> ViewYesNoParameters
    {
        get { return (ObservableCollection<Parameter>)GetValue(ViewYesNoParametersProperty); }
        set { SetValue(ViewYesNoParametersProperty, value); }
    }

    public ObservableCollection<TextNoteType> TextNoteTypes
    {
        get { return (ObservableCollection<TextNoteType>)GetValue(TextNoteTypesProperty); }
        set { SetValue(TextNoteTypesProperty, value); }
    }

    public TextNoteType OptionLabelTextType
    {
        get { return (TextNoteType)GetValue(OptionLabelTextTypeProperty); }
        set { SetValue(OptionLabelTextTypeProperty, value); }
    }

    public ObservableCollection<Element> LineStyles
    {
        get { return (ObservableCollection<Element>)GetValue(LineStylesProperty); }
        set { SetValue(LineStylesProperty, value); }
    }

    public Element OptionLabelLineStyle
    {
        get { return (Element)GetValue(OptionLabelLineStyleProperty); }
        set { SetValue(OptionLabelLineStyleProperty, value); }
    }

    /// <summary>
    /// OnPrimarySolveViewChanged only updates SolveViewGroups, so views in this collection keep
    /// their own IsPrimarySolveView values.
    /// </summary>
    public ObservableCollection<ViewGroup> OriginalSolveViewGroups
    {
        get { return (ObservableCollection<ViewGroup>)GetValue(OriginalSolveViewGroupsProperty); }
        set { SetValue(OriginalSolveViewGroupsProperty, value); }
    }

    public ObservableCollection<ViewGroup> OriginalExportIFCViewGroups
    {
        get { return (ObservableCollection<ViewGroup>)GetValue(OriginalExportIFCViewGroupsProperty); }
        set { SetValue(OriginalExportIFCViewGroupsProperty, value); }
    }

    /// <summary>
    /// Replacing this collection does not reapply the primary flag. The new views keep whatever
    /// IsPrimarySolveView values they already carry until PrimarySolveView changes again.
    /// </summary>
    public ObservableCollection<ViewGroup> SolveViewGroups
    {
        // Null until RefreshViewSettings assigns it; SaveViewSettings, the create command and
        // OnPrimarySolveViewChanged all enumerate it, so each needs it assigned first.
        get { return (ObservableCollection<ViewGroup>)GetValue(SolveViewGroupsProperty); }
        set { SetValue(SolveViewGroupsProperty, value); }
    }

    public ObservableCollection<ViewModel> SolveViews
    {
        // Null until RefreshViewSettings runs. That method searches this list by UniqueId, and
        // when no entry matches it leaves PrimarySolveView as it was.
        get { return (ObservableCollection<ViewModel>)GetValue(SolveViewsProperty); }
        set { SetValue(SolveViewsProperty, value); }
    }

    public ViewModel PrimarySolveView
    {
        // When this is null, SaveViewSettings saves a null element id as the primary solve view;
        // otherwise it saves the Id of this model's View.
        get { return (ViewModel)GetValue(PrimarySolveViewProperty); }
        // Setting a different value runs OnPrimarySolveViewChanged synchronously, before SetValue
        // returns, so the group flags are already updated on the next line.
        set { SetValue(PrimarySolveViewProperty, value); }
    }

    /// <summary>
    /// Keeps the IsPrimarySolveView flag on every view in SolveViewGroups in step with
    /// PrimarySolveView. WPF calls this only when the stored value actually changes, so assigning
    /// the same ViewModel instance again does not run it.
    /// </summary>
    private static void OnPrimarySolveViewChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        // The cast holds because the property is registered with Settings as its owner type.
        var settings = (Settings)d;
        // The new value is already stored when this callback runs, so this equals e.NewValue. Null
        // means no primary view is chosen.
        var primary = settings.PrimarySolveView;

        // SolveViewGroups has to be assigned before PrimarySolveView is set, because this loop
        // enumerates it without a null check.
        foreach (var group in settings.SolveViewGroups)
        {
            // A view listed in more than one group is visited once per group, and each copy gets
            // the same result.
            foreach (var view in group.Views)
            {
                // Every view is written, not just the match, so the view that was primary before
                // gets cleared. Matching is by ViewId rather than by reference, so separate
                // ViewModel objects for the same Revit view are all flagged. For example, groups
                // A{1,2} and B{2,3} with primary view 2 leave view 2 flagged in both groups and
                // views 1 and 3 cleared. With primary null, every flag ends up false.
                view.IsPrimarySolveView = primary != null && view.ViewId == primary.ViewId;
            }
        }
    }

    /// <summary>
    /// These groups are not touched when the primary solve view changes.
    /// </summary>
    public ObservableCollection<ViewGroup> ExportIFCViewGroups
    {
        get { return (ObservableCollection<ViewGroup>)GetValue(ExportIFCViewGroupsProperty); }
        set { SetValue(ExportIFCViewGroupsProperty, value); }
    }

    public ObservableCollection<ViewModel> Export3DViews
    {
        get { return (ObservableCollection<ViewModel>)GetValue(Export3DViewsProperty); }
        set { SetValue(Export3DViewsProperty, value); }
    }

    /// <summary>
    /// A ViewModel collection like SolveViews, but neither the primary-view lookup nor the change
    /// callback reads it.
    /// </summary>
    public ObservableCollection<ViewModel> ProjectViews
    {
        get { return (ObservableCollection<ViewModel>)GetValue(ProjectViewsProperty); }
        set { SetValue(ProjectViewsProperty, value); }
    }
}
