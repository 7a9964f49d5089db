/*
 * Sets up the Settings window: the constructor stores the Revit document and optional UI
 * application, reads the project's settings XML and several application settings into properties,
 * creates empty observable collections for the window's lists, and finally makes the window its
 * own data context so bindings resolve against these properties. A command handler loads the
 * "Selected Options List" family from the add-in's Resources folder into the document inside a
 * transaction, only when no family of that name is already present, then marks it loaded and asks
 * the application to refresh. A keystroke handler blocks non-integer text when the document tied
 * to the extents object uses imperial display units.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;
using Autodesk.Revit.DB;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Forms;
using System.Windows.Input;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Windows;
using WinForms = System.Windows.Forms;
using System.IO.Compression;
using Autodesk.Revit.Exceptions;
using static GarbeRen.Revit.SettingTools;
using Binding = System.Windows.Data.Binding;
using KeyEventArgs = System.Windows.Input.KeyEventArgs;
using MessageBox = System.Windows.MessageBox;
using System.Windows.Automation.Peers;
using System.Windows.Interop;
using System.Windows.Media.Animation;
using static Autodesk.Revit.DB.ProjectInfo;
using System.Security.Cryptography;
using System.Runtime.CompilerServices;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for Settings.xaml
    /// </summary>
    public partial class Settings : System.Windows.Window
    {
        void LoadSelectedOptionsListFamilyCommandExecute()
        {
            Logger.LogDebug($"{nameof(Settings)}.{nameof(LoadSelectedOptionsListFamilyCommandExecute)}");
            var currentLocation = Assembly.GetExecutingAssembly();
            var directory = new FileInfo(currentLocation.Location);
            // The path climbs one folder above the one holding the executing assembly, so an
            // assembly at C:\A\B\x.dll resolves to C:\A\Resources\Selected Options List.rfa.
            var familyFilePath = directory.Directory.Parent.FullName + @"\Resources\Selected Options List.rfa";
            if (File.Exists(familyFilePath))
            {
                try
                {
                    var loadedFamilies = new FilteredElementCollector(doc)
                        .OfClass(typeof(Family))
                        .Select(fam => (Family)fam)
                        .Where(fam => fam.Name == "Selected Options List");

                    // When a family with this exact name already exists, loading is skipped, but
                    // the message, the flag and the refresh below still run.
                    if (loadedFamilies.Count() < 1)
                    {
                        // Revit only allows document changes inside a started transaction; if
                        // LoadFamily throws, Commit is skipped and control goes to the catch
                        // below.
                        using (var trans = new Transaction(doc, "Load GarbeRen Selected Options List Family"))
                        {
                            trans.Start();
                            doc.LoadFamily(familyFilePath);
                            trans.Commit();
                        }
                    }

                    MessageBox.Show($"Family '{"Selected Options List"}' has been loaded. Use this family to display option selections in a table format.", "Selected Options List Family Loaded", MessageBoxButton.OK, MessageBoxImage.Information);
                    IsSelectedOptionsListFamilyLoaded = true;
                    // The null-conditional call skips the refresh when no application instance is
                    // set.
                    ExtApp.thisApp?.RefreshSolTableTrigger(doc);
                }
                catch (Exception ex)
                {
                    // On failure the error is shown and logged, and
                    // IsSelectedOptionsListFamilyLoaded keeps its earlier value.
                    Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading Selected Options List Family");
                    Logger.LogError($"{nameof(Settings)}.{nameof(LoadSelectedOptionsListFamilyCommandExecute)}", ex);
                }
            }
            else
            {
                MessageBox.Show($"Unable to locate '{"Selected Options List.rfa"}' file.", "Error Loading Selected Options List Family.  Please reinstall Garberen to ensure the family is mapped correctly.", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        public Settings(Document _doc, UIApplication _uiApp = null)
        {
            InitializeComponent();

            // Passing null leaves uiApp at whatever value it already had.
            if (_uiApp != null)
                uiApp = _uiApp;

            doc = _doc;
            // lspecFile must be read here because DisableBackupGarberenXML further down is derived
            // from it.
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            IsProjectInfoEditable = true;
            ErrorMessage = "";

            var solveViews = new FilteredElementCollector(doc)
                .OfClass(typeof(ViewPlan))
                .WhereElementIsNotElementType()
                .Select(vp => (ViewPlan)vp)
                .Where(vp => vp.Name == GarbeRenDefaults.DefaultPrimarySolveViewName);

            // The flag is only ever set to true here; with no matching plan view it keeps its
            // prior value.
            if (solveViews.Count() > 0)
                DefaultPrimarySolveViewExist = true;

            IsSelectedOptionsListFamilyLoaded = ProjectTools.IsFamilyLoaded(doc, "Selected Options List");

            ProjectSettings = new ProjectSettings();
            CleanUpSettings = new CleanUpSettings();
            ViewTextParameters = new ObservableCollection<Autodesk.Revit.DB.Parameter>();
            ViewYesNoParameters = new ObservableCollection<Autodesk.Revit.DB.Parameter>();

            SolveViewGroups = new ObservableCollection<ViewGroup>();
            SolveViews = new ObservableCollection<ViewModel>();

            ExportIFCViewGroups = new ObservableCollection<ViewGroup>();
            Export3DViews = new ObservableCollection<ViewModel>();

            ProjectViews = new ObservableCollection<ViewModel>();

            TextNoteTypes = new ObservableCollection<TextNoteType>();
            LineStyles = new ObservableCollection<Element>();
            RefPlaneSubCats = new ObservableCollection<CategoryModel>();
            LotJobSheetSets = new ObservableCollection<LotJobSheetSet>();
            FilteredLotJobSheetSets = new ObservableCollection<LotJobSheetSet>();
            QcViewSheetSetList = new ObservableCollection<ViewSheetSetModel>();
            QcExportPDFSettingsList = new ObservableCollection<ExportPDFSettingsModel>();
            ProjectFiles = new ObservableCollection<RevitProjectFile>();
            SolveRoutines = new ObservableCollection<RevitSolveRoutine>();
            ProjectDetails = new ObservableCollection<ProjectDetailsCategory>();
            GlobalExportPDFSettingsList = new ObservableCollection<ExportPDFSettingsModel>();
            GlobalPriority = new Dictionary<GlobalPriority, string>();

            // This replaces the empty dictionary created just above; the explicit cast throws
            // InvalidCastException at runtime unless the shared value really is a
            // Dictionary<GlobalPriority, string>.
            GlobalPriority = (Dictionary<GlobalPriority, string>)DispatchTools.DictGlobalPriority;

            // Convert.ToBoolean turns a null setting into false, parses "true" or "false" without
            // regard to case, and throws FormatException for any other text; the same holds for
            // the Include and AutoLogin flags below.
            StartRemote = Convert.ToBoolean(SettingTools.GetAppSetting("AutoStartRemote"));

            SetAuthenticationButtonLabel();
            SetUserInformation();

            DisableBackupGarberenXML = SettingTools.GetOptionDisableBackupGarberenXML(lspecFile);

            IncludeGarberenXML = Convert.ToBoolean(SettingTools.GetAppSetting("IncludeGarberenXML"));
            IncludeUserXML = Convert.ToBoolean(SettingTools.GetAppSetting("IncludeUserXML"));
            IncludeHistoryXML = Convert.ToBoolean(SettingTools.GetAppSetting("IncludeHistoryXML"));
            IncludeConnectDb = Convert.ToBoolean(SettingTools.GetAppSetting("IncludeConnectPendingDatabase"));

            UserName = Environment.UserName;

            AutoLogin = Convert.ToBoolean(SettingTools.GetAppSetting("AutoSignInACC"));
            AutoLoginExecutable = SettingTools.GetAppSetting("ACCAutoLoginExecutableLocation");

            IsXrayInstalled = SettingTools.IsXrayInstalled();

            // Assigned last so bindings read fully initialised properties; the text-input handler
            // also depends on DataContext being this window.
            DataContext = this;
        }

        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            Settings ctx = DataContext as Settings;
            // Both checks keep the handler inert until the data context is set and the extents
            // object has a document; with metric units every keystroke passes through.
            if (ctx != null && ctx.CenterLabelMaxObjectExtents.doc != null)
            {
                if (ctx.CenterLabelMaxObjectExtents.doc.DisplayUnitSystem == DisplayUnit.IMPERIAL)
                {
                    int result;
                    // Each composed text chunk is tested on its own: "7" parses and is let
                    // through, while "." or "-" fail, so Handled becomes true and the character
                    // never reaches the text box.
                    e.Handled = !Int32.TryParse(e.Text, out result);
                }
            }
        }
    }
}
