/*
 * Declares the state of the Settings window as WPF dependency properties, so XAML bindings and
 * code-behind share one store for error text, builder defaults, solve and export view groups,
 * sheet sets, PDF export lists, server backup and email options, and label distances. Each
 * property is registered once as a static field owned by Settings. The instance wrappers shown
 * only forward to GetValue and SetValue and add no logic. Every registration except
 * PrimarySolveView passes no metadata, so each value starts at its type's default: null for
 * strings, models and collections, false for bools, and 0 for the int. The one change callback, on
 * PrimarySolveView, pushes the chosen view into the IsPrimarySolveView flag of each view held in
 * SolveViewGroups, so those groups have to be set first. Four plain fields sit beside the bound
 * state and are invisible to bindings.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Forms;
using GarbeRen.Common.Models;
using GarbeRen.Common.Security;
using GarbeRen.Platform.Messages.Data;
using GarbeRen.Licensing;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Dialogs;
using GarbeRen.Revit.Extensions;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Models.API;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Common.Mvvm;
using GarbeRen.Common.Services;
using GarbeRen.Platform.Messages;
using Microsoft.Extensions.Configuration;
using Microsoft.VisualBasic;
using Microsoft.Win32;
using QlmLicenseLib;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using Clipboard = System.Windows.Clipboard;
using Color = System.Windows.Media.Color;
using ComboBox = System.Windows.Controls.ComboBox;
using Control = System.Windows.Controls.Control;
using ListBox = System.Windows.Controls.ListBox;
using Point = System.Windows.Point;
using TreeView = System.Windows.Controls.TreeView;
using UserControl = System.Windows.Controls.UserControl;

namespace GarbeRen.Revit.Views
{
    public partial class Settings
    {
        #region PrivateVariables

        /// <summary>
        /// Public field rather than a dependency property; WPF bindings cannot target fields, so
        /// this value is only read and written from code.
        /// </summary>
        public string lspecFile;
        /// <summary>
        /// The Revit document and UI application the window works against are plain private fields,
        /// so replacing them raises no change notification for any bound control.
        /// </summary>
        private Document doc;
        /// <summary>
        /// Private collection of lot job sheet sets, separate from the bound LotJobSheetSets and
        /// FilteredLotJobSheetSets properties; being a field, replacing it updates nothing in the
        /// UI unless code also assigns it to one of those properties.
        /// </summary>
        private ObservableCollection<LotJobSheetSet> vsslist;
        private UIApplication uiApp;

        #endregion

        #region DependencyProperties

        //
        // Error Handling
        //
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(Settings));
        /// <summary>
        /// Backed by ErrorMessageProperty, so setting it updates any control bound to it; it starts
        /// as null until code assigns text.
        /// </summary>
        public string ErrorMessage
        {
            get => (string)GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }
        public static readonly DependencyProperty IsProjectInfoEditableProperty = DependencyProperty.Register("IsProjectInfoEditable", typeof(bool), typeof(Settings));
        /// <summary>
        /// Bool dependency property with no metadata, so it reads false until set; the getter's
        /// unboxing cast depends on that non-null value-type default.
        /// </summary>
        public bool IsProjectInfoEditable
        {
            get => (bool)GetValue(IsProjectInfoEditableProperty);
            set => SetValue(IsProjectInfoEditableProperty, value);
        }

        public static readonly DependencyProperty DispatchQueueProperty = DependencyProperty.Register("DispatchQueue", typeof(string), typeof(Settings));
        /// <summary>
        /// String held in the property system and null until assigned; nothing in the registration
        /// checks or normalises what is stored.
        /// </summary>
        public string DispatchQueue
        {
            get => (string)GetValue(DispatchQueueProperty);
            set => SetValue(DispatchQueueProperty, value);
        }

        //
        // Builder Tab
        //

        // General
        public static readonly DependencyProperty DefaultJobLocationProperty = DependencyProperty.Register("DefaultJobLocation", typeof(string), typeof(Settings));
        /// <summary>
        /// Starts null, so callers that build paths from it must handle the unset case before
        /// combining it with other path parts.
        /// </summary>
        public string DefaultJobLocation
        {
            get => (string)GetValue(DefaultJobLocationProperty);
            set => SetValue(DefaultJobLocationProperty, value);
        }
        public static DependencyProperty DefaultNotifyEmailAddressProperty = DependencyProperty.Register("DefaultNotifyEmailAddress", typeof(string), typeof(Settings));
        /// <summary>
        /// Wrapper over DefaultNotifyEmailAddressProperty; the string is stored exactly as given,
        /// with no format check in the setter or the registration.
        /// </summary>
        public string DefaultNotifyEmailAddress
        {
            get => (string)GetValue(DefaultNotifyEmailAddressProperty);
            set => SetValue(DefaultNotifyEmailAddressProperty, value);
        }
        public static readonly DependencyProperty ProjectSettingsProperty = DependencyProperty.Register("ProjectSettings", typeof(ProjectSettings), typeof(Settings));
        /// <summary>
        /// Holds a ProjectSettings object by reference; edits to its members don't go through
        /// SetValue, so only assigning a different object raises a change for this property.
        /// </summary>
        public ProjectSettings ProjectSettings
        {
            get => (ProjectSettings)GetValue(ProjectSettingsProperty);
            set => SetValue(ProjectSettingsProperty, value);
        }
        public static readonly DependencyProperty CleanUpSettingsProperty = DependencyProperty.Register("CleanUpSettings", typeof(CleanUpSettings), typeof(Settings));
        /// <summary>
        /// Same rule as ProjectSettings: the property changes only when a new CleanUpSettings
        /// instance is assigned, not when fields inside the current one are edited.
        /// </summary>
        public CleanUpSettings CleanUpSettings
        {
            get => (CleanUpSettings)GetValue(CleanUpSettingsProperty);
            set => SetValue(CleanUpSettingsProperty, value);
        }
        /// <summary>
        /// Two lists of Revit Parameter objects registered with the same collection type; only the
        /// registered name tells them apart, so binding to the wrong one yields the other list
        /// without any type error.
        /// </summary>
        public static readonly DependencyProperty ViewTextParametersProperty = DependencyProperty.Register("ViewTextParameters", typeof(ObservableCollection<Parameter>), typeof(Settings));
        public static readonly DependencyProperty ViewYesNoParametersProperty = DependencyProperty.Register("ViewYesNoParameters", typeof(ObservableCollection<Parameter>), typeof(Settings));
        public ObservableCollection<Parameter> ViewTextParameters
        {
            get => (ObservableCollection<Parameter>)GetValue(ViewTextParametersProperty);
            set => SetValue(ViewTextParametersProperty, value);
        }
        public ObservableCollection<Parameter> ViewYesNoParameters
        {
            get => (ObservableCollection<Parameter>)GetValue(ViewYesNoParametersProperty);
            set => SetValue(ViewYesNoParametersProperty, value);
        }
        //
        // Display Option Labels
        //
        public static readonly DependencyProperty TextNoteTypesProperty = DependencyProperty.Register("TextNoteTypes", typeof(ObservableCollection<TextNoteType>), typeof(Settings));
        /// <summary>
        /// Candidate TextNoteType elements for the label picker; OptionLabelTextType holds the
        /// choice, and nothing here checks that the chosen type is a member of this list.
        /// </summary>
        public ObservableCollection<TextNoteType> TextNoteTypes
        {
            get => (ObservableCollection<TextNoteType>)GetValue(TextNoteTypesProperty);
            set => SetValue(TextNoteTypesProperty, value);
        }
        public static readonly DependencyProperty OptionLabelTextTypeProperty = DependencyProperty.Register("OptionLabelTextType", typeof(TextNoteType), typeof(Settings));
        public TextNoteType OptionLabelTextType
        {
            get => (TextNoteType)GetValue(OptionLabelTextTypeProperty);
            set => SetValue(OptionLabelTextTypeProperty, value);
        }
        public static readonly DependencyProperty LineStylesProperty = DependencyProperty.Register("LineStyles", typeof(ObservableCollection<Element>), typeof(Settings));
        /// <summary>
        /// Typed as plain Element, so any Revit element fits this list and its selected
        /// OptionLabelLineStyle; the property system does not restrict them to line styles.
        /// </summary>
        public ObservableCollection<Element> LineStyles
        {
            get => (ObservableCollection<Element>)GetValue(LineStylesProperty);
            set => SetValue(LineStylesProperty, value);
        }
        public static readonly DependencyProperty OptionLabelLineStyleProperty = DependencyProperty.Register("OptionLabelLineStyle", typeof(Element), typeof(Settings));
        public Element OptionLabelLineStyle
        {
            get => (Element)GetValue(OptionLabelLineStyleProperty);
            set => SetValue(OptionLabelLineStyleProperty, value);
        }

        //
        // Solve Settings
        //
        public static readonly DependencyProperty OriginalSolveViewGroupsProperty = DependencyProperty.Register("OriginalolveViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(Settings));
        /// <summary>
        /// Second group list kept beside SolveViewGroups; OnPrimarySolveViewChanged walks only
        /// SolveViewGroups, so views reached only through this list keep whatever
        /// IsPrimarySolveView flags they already had.
        /// </summary>
        public ObservableCollection<ViewGroup> OriginalSolveViewGroups
        {
            get => (ObservableCollection<ViewGroup>)GetValue(OriginalSolveViewGroupsProperty);
            set => SetValue(OriginalSolveViewGroupsProperty, value);
        }
        public static readonly DependencyProperty OriginalExportIFCViewGroupsProperty = DependencyProperty.Register("OriginalExportIFCViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(Settings));
        /// <summary>
        /// Independent of ExportIFCViewGroups at the property level; the two hold the same
        /// collection only if code assigns the same instance to both.
        /// </summary>
        public ObservableCollection<ViewGroup> OriginalExportIFCViewGroups
        {
            get => (ObservableCollection<ViewGroup>)GetValue(OriginalExportIFCViewGroupsProperty);
            set => SetValue(OriginalExportIFCViewGroupsProperty, value);
        }
        public static readonly DependencyProperty SolveViewGroupsProperty = DependencyProperty.Register("SolveViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(Settings));
        /// <summary>
        /// Has no change callback, so assigning new groups does not rerun
        /// OnPrimarySolveViewChanged; the flags are refreshed only when PrimarySolveView itself
        /// changes.
        /// </summary>
        public ObservableCollection<ViewGroup> SolveViewGroups
        {
            get => (ObservableCollection<ViewGroup>)GetValue(SolveViewGroupsProperty);
            set => SetValue(SolveViewGroupsProperty, value);
        }
        public static readonly DependencyProperty SolveViewsProperty = DependencyProperty.Register("SolveViews", typeof(ObservableCollection<ViewModel>), typeof(Settings));
        /// <summary>
        /// Flat view list separate from the groups; the callback sets flags on ViewModel objects
        /// reached through SolveViewGroups, so a view here sees the change only if the same
        /// instance also sits in a group.
        /// </summary>
        public ObservableCollection<ViewModel> SolveViews
        {
            get => (ObservableCollection<ViewModel>)GetValue(SolveViewsProperty);
            set => SetValue(SolveViewsProperty, value);
        }

        /// <summary>
        /// FrameworkPropertyMetadata with only a changed callback keeps the default at null, and
        /// WPF calls OnPrimarySolveViewChanged only when the effective value changes, so setting
        /// the same ViewModel instance again does not refresh the flags.
        /// </summary>
        public static readonly DependencyProperty PrimarySolveViewProperty = DependencyProperty.Register("PrimarySolveView", typeof(ViewModel), typeof(Settings), new FrameworkPropertyMetadata(OnPrimarySolveViewChanged));
        public ViewModel PrimarySolveView
        {
            get => (ViewModel)GetValue(PrimarySolveViewProperty);
            set => SetValue(PrimarySolveViewProperty, value);
        }

        /// <summary>
        /// Static by WPF's callback signature; the window is recovered from the DependencyObject
        /// argument. All flags are recomputed on each change, so the cost grows with the number of
        /// views across all groups.
        /// </summary>
        private static void OnPrimarySolveViewChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // The cast succeeds because the property is registered with Settings as its owner, so
            // WPF invokes this callback only for Settings instances.
            Settings window = (Settings)d;
            // The callback walks SolveViewGroups and reads PrimarySolveView.ViewId. It does nothing
            // until the groups are loaded, and clears every flag when PrimarySolveView is null.
            // Load the groups first, then pick the primary view.
            if (window.SolveViewGroups == null)
                return;
            // Example: group A holds views with ViewId 5 and 7 and group B holds 9; choosing a
            // primary view with ViewId 7 sets the flag on 7 and clears it on 5 and 9.
            foreach (ViewGroup vg in window.SolveViewGroups)
            {
                foreach (ViewModel vm in vg.Views)
                {
                    // Matching is by ViewId, not by instance, so two ViewModel objects with the
                    // same id in different groups both end up flagged; PrimarySolveView already
                    // returns the new value here, the same one carried in e.NewValue.
                    if (window.PrimarySolveView != null && vm.ViewId == window.PrimarySolveView.ViewId)
                        vm.IsPrimarySolveView = true;
                    else
                        vm.IsPrimarySolveView = false;
                }
            }
        }

        //
        // Export IFC Settings
        //
        public static readonly DependencyProperty ExportIFCViewGroupsProperty = DependencyProperty.Register("ExportIFCViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(Settings));
        /// <summary>
        /// IFC export group list; the primary-solve-view callback never touches the views inside
        /// it.
        /// </summary>
        public ObservableCollection<ViewGroup> ExportIFCViewGroups
        {
            get => (ObservableCollection<ViewGroup>)GetValue(ExportIFCViewGroupsProperty);
            set => SetValue(ExportIFCViewGroupsProperty, value);
        }
        //
        // Export 3D Views Settings
        //
        public static readonly DependencyProperty Export3DViewsProperty = DependencyProperty.Register("Export3DViews", typeof(ObservableCollection<ViewModel>), typeof(Settings));
        /// <summary>
        /// Reference to a view list; adding or removing items raises collection events but not a
        /// change on this property, which changes only on reassignment.
        /// </summary>
        public ObservableCollection<ViewModel> Export3DViews
        {
            get => (ObservableCollection<ViewModel>)GetValue(Export3DViewsProperty);
            set => SetValue(Export3DViewsProperty, value);
        }
        //
        // Project Views Settings
        //
        public static readonly DependencyProperty ProjectViewsProperty = DependencyProperty.Register("ProjectViews", typeof(ObservableCollection<ViewModel>), typeof(Settings));
        /// <summary>
        /// Same reference rule as Export3DViews: bindings to this property see a new list only when
        /// a different collection is assigned.
        /// </summary>
        public ObservableCollection<ViewModel> ProjectViews
        {
            get => (ObservableCollection<ViewModel>)GetValue(ProjectViewsProperty);
            set => SetValue(ProjectViewsProperty, value);
        }
        //
        // Post Solve Settings
        //
        public static readonly DependencyProperty PurgeAfterSolveProperty = DependencyProperty.Register("PurgeAfterSolve", typeof(bool), typeof(Settings));
        public static readonly DependencyProperty PreserveWorksetsProperty = DependencyProperty.Register("PreserveWorksets", typeof(bool), typeof(Settings));

        public static readonly DependencyProperty LotJobSheetSetsProperty = DependencyProperty.Register("LotJobSheetSets", typeof(ObservableCollection<LotJobSheetSet>), typeof(Settings));
        /// <summary>
        /// Full set of lot job sheet sets; nothing in the registrations links it to
        /// FilteredLotJobSheetSets, so code that changes one has to update the other itself.
        /// </summary>
        public ObservableCollection<LotJobSheetSet> LotJobSheetSets
        {
            get => (ObservableCollection<LotJobSheetSet>)GetValue(LotJobSheetSetsProperty);
            set => SetValue(LotJobSheetSetsProperty, value);
        }
        public static readonly DependencyProperty FilteredLotJobSheetSetsProperty = DependencyProperty.Register("FilteredViewSheetSets", typeof(ObservableCollection<LotJobSheetSet>), typeof(Settings));
        /// <summary>
        /// The registered name differs from this wrapper's name; the property system reports and
        /// identifies this value by the registered string, not by the wrapper.
        /// </summary>
        public ObservableCollection<LotJobSheetSet> FilteredLotJobSheetSets
        {
            get => (ObservableCollection<LotJobSheetSet>)GetValue(FilteredLotJobSheetSetsProperty);
            set => SetValue(FilteredLotJobSheetSetsProperty, value);
        }
        public static readonly DependencyProperty SelLotJobSheetSetProperty = DependencyProperty.Register("SelLotJobSheetSet", typeof(LotJobSheetSet), typeof(Settings));
        /// <summary>
        /// Current sheet set selection; as a reference-typed property it starts null, so readers
        /// must handle the no-selection case.
        /// </summary>
        public LotJobSheetSet SelLotJobSheetSet
        {
            get => (LotJobSheetSet)GetValue(SelLotJobSheetSetProperty);
            set => SetValue(SelLotJobSheetSetProperty, value);
        }
        public static readonly DependencyProperty RefPlaneSubCatsProperty = DependencyProperty.Register("RefPlaneSubCats", typeof(ObservableCollection<CategoryModel>), typeof(Settings));
        /// <summary>
        /// Reference plane subcategory choices; SelRefPlaneSubCat holds the pick and is null until
        /// one is made, with no check that it comes from this list.
        /// </summary>
        public ObservableCollection<CategoryModel> RefPlaneSubCats
        {
            get => (ObservableCollection<CategoryModel>)GetValue(RefPlaneSubCatsProperty);
            set => SetValue(RefPlaneSubCatsProperty, value);
        }
        public static readonly DependencyProperty SelRefPlaneSubCatProperty = DependencyProperty.Register("SelRefPlaneSubCat", typeof(CategoryModel), typeof(Settings));
        public CategoryModel SelRefPlaneSubCat
        {
            get => (CategoryModel)GetValue(SelRefPlaneSubCatProperty);
            set => SetValue(SelRefPlaneSubCatProperty, value);
        }
        //
        // Label Settings
        //
        // Label Settings -> Options List
        public static readonly DependencyProperty IsSelectedOptionsListFamilyLoadedProperty = DependencyProperty.Register("IsSelectedOptionsListFamilyLoaded", typeof(bool), typeof(Settings));
        //
        // Default Solve View Settings
        //
        public static readonly DependencyProperty DefaultPrimarySolveViewExistProperty = DependencyProperty.Register("DefaultPrimarySolveViewExist", typeof(bool), typeof(Settings));

        //
        // Include\Exclude Project Files
        //
        public static readonly DependencyProperty ProjectFilesProperty = DependencyProperty.Register("ProjectFiles", typeof(ObservableCollection<RevitProjectFile>), typeof(Settings));

        //
        // Solve Routines
        //
        public static readonly DependencyProperty SolveRoutinesProperty = DependencyProperty.Register("SolveRoutines", typeof(ObservableCollection<RevitSolveRoutine>), typeof(Settings));

        //
        // Project Details
        //
        public static readonly DependencyProperty ProjectDetailsProperty = DependencyProperty.Register("ProjectDetails", typeof(ObservableCollection<ProjectDetailsCategory>), typeof(Settings));

        //
        // ***************************************************** Post Solve Actions Tab - Start *****************************************************
        //

        public static readonly DependencyProperty LotExcludeFoldersProperty = DependencyProperty.Register("LotExcludeFolders", typeof(ObservableCollection<DirectoryInfo>), typeof(Settings));

        /// <summary>
        /// FileInfo collection with two siblings of the same type below; each is a separate
        /// property value, so editing one list's contents never reaches the others.
        /// </summary>
        public static readonly DependencyProperty LotExcludeFilesAndFoldersProperty = DependencyProperty.Register("LotExcludeFilesAndFolders", typeof(ObservableCollection<FileInfo>), typeof(Settings));

        public static readonly DependencyProperty PostLotExcludeFilesAndFoldersProperty = DependencyProperty.Register("PostLotExcludeFilesAndFolders", typeof(ObservableCollection<FileInfo>), typeof(Settings));

        /// <summary>
        /// Another independent FileInfo collection; its registration does not derive it from the
        /// two lists above, so it changes only when code assigns or edits it.
        /// </summary>
        public static readonly DependencyProperty CombinedPostLotExcludeFilesAndFoldersProperty = DependencyProperty.Register("CombinedPostLotExcludeFilesAndFolders", typeof(ObservableCollection<FileInfo>), typeof(Settings));

        /// <summary>
        /// Each bool flag in this group has no wrapper and no callback, so setting one never
        /// updates another; any tie between them, such as select-all against exclude-none, must be
        /// kept by the code that sets them.
        /// </summary>
        public static readonly DependencyProperty PostLotExcludeAllCheckedProperty = DependencyProperty.Register("PostLotExcludeAllChecked", typeof(bool), typeof(Settings));

        public static readonly DependencyProperty PostLotSelectAllCheckedProperty = DependencyProperty.Register("PostLotSelectAllChecked", typeof(bool), typeof(Settings));

        public static readonly DependencyProperty PostLotProjectFileCheckedProperty = DependencyProperty.Register("PostLotProjectFileChecked", typeof(bool), typeof(Settings));

        public static readonly DependencyProperty PostLotSheetsFileCheckedProperty = DependencyProperty.Register("PostLotSheetsFileChecked", typeof(bool), typeof(Settings));

        public static readonly DependencyProperty PostLotXMLFileCheckedProperty = DependencyProperty.Register("PostLotXMLFileChecked", typeof(bool), typeof(Settings));

        public static readonly DependencyProperty PostLotExcludeNoneCheckedProperty = DependencyProperty.Register("PostLotExcludeNoneChecked", typeof(bool), typeof(Settings));

        //
        // ***************************************************** Post Solve Actions Tab - End *****************************************************
        //

        //
        // ***************************************************** Export PDF Tab - Start *****************************************************
        //

        // Export PDF Settings - Settings
        public static readonly DependencyProperty GlobalExportPDFSettingsListProperty = DependencyProperty.Register("GlobalExportPDFSettingsList", typeof(ObservableCollection<ExportPDFSettingsModel>), typeof(Settings));
        /// <summary>
        /// The field name and the registered name differ; e.Property.Name in change notifications
        /// reports GlobalViewSheetSetList, not the field's name.
        /// </summary>
        public static readonly DependencyProperty GlobalViewSheetSetProperty = DependencyProperty.Register("GlobalViewSheetSetList", typeof(ObservableCollection<LotJobSheetSet>), typeof(Settings));

        // *** Single Project PDF Export Settings ***
        public static DependencyProperty GlobalExportPDFSettingsModelProperty = DependencyProperty.Register("GlobalExportPDFSettingsModel", typeof(ExportPDFSettingsModel), typeof(Settings));

        // *** Bulk Project PDF Export Settings ***
        // -- Bulk Project PDF Export Settings - QC View Sheet Sets --
        public static readonly DependencyProperty QcViewSheetSetListProperty = DependencyProperty.Register("QcViewSheetSetList", typeof(ObservableCollection<ViewSheetSetModel>), typeof(Settings));
        /// <summary>
        /// Selected QC sheet set, null until chosen; the registration does not check that it
        /// belongs to QcViewSheetSetList.
        /// </summary>
        public static readonly DependencyProperty SelQcViewSheetSetProperty = DependencyProperty.Register("SelQcViewSheetSet", typeof(ViewSheetSetModel), typeof(Settings));

        // -- Bulk Project PDF Export Settings - QC Export PDF Settings --
        public static readonly DependencyProperty QcExportPDFSettingsListProperty = DependencyProperty.Register("QcExportPDFSettingsList", typeof(ObservableCollection<ExportPDFSettingsModel>), typeof(Settings));
        /// <summary>
        /// Same pattern for QC export PDF settings: the selection is held apart from
        /// QcExportPDFSettingsList and starts null.
        /// </summary>
        public static readonly DependencyProperty SelQcExportPDFSettingsProperty = DependencyProperty.Register("SelQcExportPDFSettings", typeof(ExportPDFSettingsModel), typeof(Settings));

        //
        // ***************************************************** Export PDF Tab - End *****************************************************
        //

        //
        // ***************************************************** Advanced Tab - Start *****************************************************
        //
        public static DependencyProperty GlobalPriorityProperty = DependencyProperty.Register("GlobalPriority", typeof(Dictionary<Common.GlobalPriority, string>), typeof(Settings));
        /// <summary>
        /// Holds the chosen priority separately from the GlobalPriority dictionary above; no
        /// callback checks that the selection is one of that dictionary's keys.
        /// </summary>
        public static DependencyProperty SelGlobalPriorityProperty = DependencyProperty.Register("SelGlobalPriority", typeof(GlobalPriority), typeof(Settings));
        /// <summary>
        /// Bool with no metadata, so remote start reads false until code or a binding sets it.
        /// </summary>
        public static DependencyProperty StartRemoteProperty = DependencyProperty.Register("StartRemote", typeof(bool), typeof(Settings));
        //
        // ***************************************************** Advanced Tab - End *****************************************************
        //

        //
        // ***************************************************** Server Settings - Start *****************************************************
        //

        public static readonly DependencyProperty AuthenticationButtonLabelProperty = DependencyProperty.Register("AuthenticationButtonLabel", typeof(string), typeof(Settings));

        /// <summary>
        /// Plain string slot for account details shown in the server section; null until assigned,
        /// and nothing here fills it.
        /// </summary>
        public static readonly DependencyProperty APSUserInformationProperty = DependencyProperty.Register("APSUserInformation", typeof(string), typeof(Settings));

        // Backup Location settings

        public static readonly DependencyProperty IsVersionLimitProperty = DependencyProperty.Register("IsVersionLimit", typeof(bool), typeof(Settings));
        /// <summary>
        /// Int with no validation callback, so any value, including zero or a negative number, is
        /// stored as given; it starts at 0, and IsVersionLimit is a separate bool that is not tied
        /// to it.
        /// </summary>
        public static readonly DependencyProperty MaxSolvedProjectsToKeepProperty = DependencyProperty.Register("MaxSolvedProjectsToKeep", typeof(int), typeof(Settings));
        /// <summary>
        /// Hub, project and folder selections are three independent properties with no change
        /// callbacks, so setting SelHub leaves SelProject and SelFolder unchanged; code that
        /// changes a parent must reset the children itself.
        /// </summary>
        public static readonly DependencyProperty SelHubProperty = DependencyProperty.Register("SelHub", typeof(APSHub), typeof(Settings));
        public static readonly DependencyProperty SelProjectProperty = DependencyProperty.Register("SelProject", typeof(APSProject), typeof(Settings));
        public static readonly DependencyProperty SelFolderProperty = DependencyProperty.Register("SelFolder", typeof(APSFolder), typeof(Settings));
        public static readonly DependencyProperty DisableBackupGarberenXMLProperty = DependencyProperty.Register("DisableBackupGarberenXML", typeof(bool), typeof(Settings));
        /// <summary>
        /// Both backup options are bare bools that start false and do not affect each other or the
        /// selections above.
        /// </summary>
        public static readonly DependencyProperty IncludeNonRevitFileInACCUploadProperty = DependencyProperty.Register("IncludeNonRevitFileInACCUpload", typeof(bool), typeof(Settings));

        // Admin Email Settings
        public static readonly DependencyProperty ServerAdministratorEmailProperty = DependencyProperty.Register("ServerAdministratorEmail", typeof(string), typeof(Settings));

        /// <summary>
        /// nameof ties the registered name to the UserName member of Settings, so renaming that
        /// member also changes the string the property system uses.
        /// </summary>
        public static readonly DependencyProperty UserNameProperty = DependencyProperty.Register(
            nameof(UserName), typeof(string), typeof(Settings));

        /// <summary>
        /// Registered the same way as UserName; the bool starts false and has no callback, so it
        /// does not change AutoLoginExecutable.
        /// </summary>
        public static readonly DependencyProperty AutoLoginProperty = DependencyProperty.Register(nameof(AutoLogin),
            typeof(bool), typeof(Settings));

        /// <summary>
        /// Executable path string, null until set; nothing in the registration checks that the file
        /// exists.
        /// </summary>
        public static readonly DependencyProperty AutoLoginExecutableProperty =
            DependencyProperty.Register(nameof(AutoLoginExecutable), typeof(string), typeof(Settings));

        // Report Email Settings
        public static readonly DependencyProperty IncludeGarberenXMLProperty = DependencyProperty.Register("IncludeGarberenXML", typeof(bool), typeof(Settings));
        /// <summary>
        /// Report attachment flags, each false until set and independent of the others, including
        /// IncludeGarberenXML above.
        /// </summary>
        public static readonly DependencyProperty IncludeUserXMLProperty = DependencyProperty.Register("IncludeUserXML", typeof(bool), typeof(Settings));
        public static readonly DependencyProperty IncludeHistoryXMLProperty = DependencyProperty.Register("IncludeHistoryXML", typeof(bool), typeof(Settings));
        public static readonly DependencyProperty IncludeConnectDbProperty = DependencyProperty.Register("IncludeConnectDb", typeof(bool), typeof(Settings));
        /// <summary>
        /// Plain bool with no coercion or callback, so it reflects only the value code last stored,
        /// not a check made when it is read.
        /// </summary>
        public static readonly DependencyProperty IsXrayInstalledProperty = DependencyProperty.Register("IsXrayInstalled", typeof(bool), typeof(Settings));

        //
        // ***************************************************** Advanced Tab - Start *****************************************************
        //
        public static readonly DependencyProperty CenterLabelMaxObjectExtentsProperty = DependencyProperty.Register("CenterLabelMaxObjectExtents", typeof(UnitViewModel), typeof(Settings));
        /// <summary>
        /// Both label distances are UnitViewModel objects held by reference, so edits inside the
        /// object don't raise a change on these properties; only assigning a new UnitViewModel
        /// does.
        /// </summary>
        public static readonly DependencyProperty GroupLabelsMaxObjectDistanceProperty = DependencyProperty.Register("GroupLabelsMaxObjectDistance", typeof(UnitViewModel), typeof(Settings));
        //
        // ***************************************************** Advanced Tab - End *****************************************************
        //

        //
        // ***************************************************** Server Settings - End *****************************************************
        //

        #endregion
    }
}
