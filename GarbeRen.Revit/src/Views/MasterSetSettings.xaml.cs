/*
 * Code-behind for a WPF dialog that edits Revit project settings for export views, option sets,
 * the DWG export setup, the option-set view template and scope box, and master-set view maps. The
 * constructor builds a throwaway floor plan and sheet inside transactions that are rolled back,
 * reads their parameters into MasterSetViewMapTemplate, and then binds the window to its own
 * dependency properties. RefreshViewSettings loads view groups and option sets from the XML file
 * and DWG setups from the document. The Save methods write them back in one TransactionGroup,
 * optionally collecting Revit failures through the shared ExtApp.thisApp state. Click handlers and
 * commands keep group and view check states in step, including across several selected option sets
 * in dgOptSets.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using Microsoft.VisualBasic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using System.Windows.Input;
using GarbeRen.Common;
using System.Xml.Linq;
using System.Xml;
using System.IO;
using System.Xml.XPath;
using GarbeRen.Revit.Models;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for MasterSetSettings.xaml
    /// </summary>
    public partial class MasterSetSettings : Window
    {
        /// <summary>
        /// Path returned by GarbeRenDefaults.GetGarbeRenXML for this document; RefreshViewSettings
        /// reads the XML through it on every refresh.
        /// </summary>
        public string lspecFile;
        /// <summary>
        /// Revit document used by every collector, temporary transaction and saved project setting
        /// in this window.
        /// </summary>
        Autodesk.Revit.DB.Document doc;
        /// <summary>
        /// Set to true in the constructor; nothing else in this class changes it.
        /// </summary>
        public static readonly DependencyProperty IsProjectInfoEditableProperty =
        DependencyProperty.Register("IsProjectInfoEditable", typeof(bool), typeof(MasterSetSettings));
        /// <summary>
        /// Registered under the name FlattenedSheetIsChecked, the same name as the CLR property that
        /// the bindings use.
        /// </summary>
        public static readonly DependencyProperty FlattenedSheetIsCheckedProperty =
        DependencyProperty.Register("FlattenedSheetIsChecked", typeof(bool), typeof(MasterSetSettings));
        
        /// <summary>
        /// Mirrors the sheets-by-element project setting; RefreshSheetExportSettings defaults it to
        /// true when no stored entity exists, unlike the flattened-sheet flag, which defaults to
        /// false.
        /// </summary>
        public static readonly DependencyProperty SheetByElementIsCheckedProperty =
        DependencyProperty.Register("SheetByElementIsChecked", typeof(bool), typeof(MasterSetSettings));

        /// <summary>
        /// The save methods store the id of SelViewTemplate.View, or null when the selected entry
        /// has no view, so SelViewTemplate itself must be non-null before any save.
        /// </summary>
        public static readonly DependencyProperty ViewTemplatesProperty =
        DependencyProperty.Register("ViewTemplates", typeof(ObservableCollection<ViewModel>), typeof(MasterSetSettings));
        public static readonly DependencyProperty SelViewTemplateProperty =
        DependencyProperty.Register("SelViewTemplate", typeof(ViewModel), typeof(MasterSetSettings));

        /// <summary>
        /// Same pattern as the view template pair: the save methods read
        /// SelScopeBoxTemplate.Element, so a selection must exist before saving.
        /// </summary>
        public static readonly DependencyProperty ScopeBoxTemplatesProperty =
        DependencyProperty.Register("ScopeBoxTemplates", typeof(ObservableCollection<ElementModel>), typeof(MasterSetSettings));
        public static readonly DependencyProperty SelScopeBoxTemplateProperty =
        DependencyProperty.Register("SelScopeBoxTemplate", typeof(ElementModel), typeof(MasterSetSettings));

        /// <summary>
        /// ViewTextParameters, ViewYesNoParameters and Levels are created empty in the constructor
        /// and are not filled anywhere in this class.
        /// </summary>
        public static readonly DependencyProperty ViewTextParametersProperty =
        DependencyProperty.Register("ViewTextParameters", typeof(ObservableCollection<Parameter>), typeof(MasterSetSettings));
        public static readonly DependencyProperty ViewYesNoParametersProperty =
        DependencyProperty.Register("ViewYesNoParameters", typeof(ObservableCollection<Parameter>), typeof(MasterSetSettings));
        public static readonly DependencyProperty LevelsProperty =
        DependencyProperty.Register("Levels", typeof(ObservableCollection<Level>), typeof(MasterSetSettings));

        /// <summary>
        /// After RefreshViewSettings, index 0 always wraps null and stands for "no DWG setup"; the
        /// remaining entries wrap the document's ExportDWGSettings elements.
        /// </summary>
        public static readonly DependencyProperty ExportDwgSetupsProperty =
        DependencyProperty.Register("ExportDwgSetups", typeof(ObservableCollection<ExportDwgSetupModel>), typeof(MasterSetSettings));
        public static readonly DependencyProperty SelExportDwgSetupProperty =
        DependencyProperty.Register("SelExportDwgSetup", typeof(ExportDwgSetupModel), typeof(MasterSetSettings));

        /// <summary>
        /// Loaded separately from ExportViewGroups with the same arguments, so it keeps the state
        /// read from the XML as a baseline that ApplyViewSettingChangesCommand_CanExecute compares
        /// against by index.
        /// </summary>
        public static readonly DependencyProperty OriginalExportViewGroupsProperty =
        DependencyProperty.Register("OriginalxportViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(MasterSetSettings));
        /// <summary>
        /// Editable groups bound to the UI; every Save method passes them to
        /// SettingTools.SaveViewGroups together with OptionSetSettings.
        /// </summary>
        public static readonly DependencyProperty ExportViewGroupsProperty =
        DependencyProperty.Register("ExportViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(MasterSetSettings));
        
        /// <summary>
        /// One entry per option set in the XML, each holding its own copies of the export view
        /// groups, rebuilt on every refresh.
        /// </summary>
        public static readonly DependencyProperty OptionSetSettingsProperty =
        DependencyProperty.Register("OptionSetSettings", typeof(ObservableCollection<OptSetSettings>), typeof(MasterSetSettings));
        /// <summary>
        /// Set to the first option set after a refresh; the check-all and uncheck-all option-set
        /// commands act only on this entry, not on the whole grid selection.
        /// </summary>
        public static readonly DependencyProperty SelOptSetProperty =
        DependencyProperty.Register("SelOptSet", typeof(OptSetSettings), typeof(MasterSetSettings));
        /// <summary>
        /// Merged groups shown when two or more option sets are selected; a null IsChecked marks a
        /// group or view whose state differs between them.
        /// </summary>
        public static DependencyProperty MultiSelOptSetExportViewGroupsProperty =
        DependencyProperty.Register("MultiSelOptSetExportViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(MasterSetSettings));
        /// <summary>
        /// Grows through AddMasterSetViewMap_Click and shrinks through
        /// RemoveMasterSetViewMapCommand.
        /// </summary>
        public static readonly DependencyProperty MasterSetViewMapsProperty =
        DependencyProperty.Register("MasterSetViewMaps", typeof(ObservableCollection<MasterSetViewMap>), typeof(MasterSetSettings));

        /// <summary>
        /// Holds the sorted source and target parameter lists gathered in the constructor; each new
        /// map is constructed from this template.
        /// </summary>
        public static readonly DependencyProperty MasterSetViewMapTemplateProperty =
        DependencyProperty.Register("MasterSetViewMapTemplate", typeof(MasterSetViewMap), typeof(MasterSetSettings));

        /// <summary>
        /// The document must contain at least one non-type Level; with none, ElementAtOrDefault
        /// returns null and reading its Id throws before the window is usable.
        /// </summary>
        public MasterSetSettings(Document _doc)
        {
            // Loads the XAML first so the named elements such as dgOptSets exist before any
            // property is set.
            InitializeComponent();
            doc = _doc;
            // Only resolves the path; the file is read later in RefreshViewSettings.
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            IsProjectInfoEditable = true;
            ViewTextParameters = new ObservableCollection<Parameter>();
            ViewYesNoParameters = new ObservableCollection<Parameter>();
            Levels = new ObservableCollection<Level>();
            ExportViewGroups = new ObservableCollection<ViewGroup>();
            ExportDwgSetups = new ObservableCollection<ExportDwgSetupModel>();

            MasterSetViewMaps = new ObservableCollection<MasterSetViewMap>();
            // Built with a null source, then filled with parameter lists below.
            MasterSetViewMapTemplate = new MasterSetViewMap(null);

            // Revit needs an open transaction to create elements. The plan and sheet exist only
            // long enough to list their parameters and are discarded by RollBack, so the document
            // is left unchanged.
            using (Transaction t = new Transaction(doc, "temp"))
            {
                t.Start();
                // Collects non-type Level elements; the first one found becomes the level of the
                // temporary plan.
                FilteredElementCollector collector = new FilteredElementCollector(doc);
                collector.WhereElementIsNotElementType().OfClass(typeof(Level));


                // Uses the document's default floor plan view family type, so the parameter list
                // matches a plan created with default settings.
                ViewPlan vn = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), collector.ElementAtOrDefault(0).Id);

                // GetOrderedParameters returns the parameters in the order Revit shows them; that
                // order is replaced by a name sort below.
                foreach (Parameter param in vn.GetOrderedParameters())
                {
                    // Parameters with StorageType.None hold no value, so they cannot serve as a
                    // mapping source.
                    if (param.StorageType != StorageType.None)
                        MasterSetViewMapTemplate.SourceViewParameters.Add(new ParameterModel(param));
                }
                // Replaces the collection with a name-sorted copy; items added after this point
                // would not be sorted.
                MasterSetViewMapTemplate.SourceViewParameters = new ObservableCollection<ParameterModel>(MasterSetViewMapTemplate.SourceViewParameters.OrderBy(pm => pm.Name));

                // InvalidElementId creates the sheet without a title block, which is enough to
                // read the sheet's own parameters.
                ViewSheet vs = ViewSheet.Create(doc, ElementId.InvalidElementId);
                foreach (Parameter param in vs.GetOrderedParameters())
                {
                    if (param.StorageType != StorageType.None)
                        MasterSetViewMapTemplate.SourceSheetParameters.Add(new ParameterModel(param));
                }
                MasterSetViewMapTemplate.SourceSheetParameters = new ObservableCollection<ParameterModel>(MasterSetViewMapTemplate.SourceSheetParameters.OrderBy(pm => pm.Name));

                // Discards both temporary elements; only the ParameterModel objects built from
                // them remain.
                t.RollBack();
            }


            // Second probe with a fresh plan. Targets need a stricter filter than sources, so they
            // are gathered separately and rolled back the same way.
            using (Transaction t = new Transaction(doc, "temp"))
            {
                t.Start();
                FilteredElementCollector collector = new FilteredElementCollector(doc);
                collector.WhereElementIsNotElementType().OfClass(typeof(Level));


                ViewPlan vn = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), collector.ElementAtOrDefault(0).Id);

                foreach (Parameter param in vn.GetOrderedParameters())
                {
                    // A target must be writable and store a string, integer or double. Four
                    // specific built-in parameter ids are excluded by value.
                    if (param.IsReadOnly == false && (param.StorageType == StorageType.String || param.StorageType == StorageType.Integer || param.StorageType == StorageType.Double) && param.Id.Value != -1005112L &&
                        param.Id.Value != -1005150L && param.Id.Value != -1005152L && param.Id.Value != -1005151L)
                        MasterSetViewMapTemplate.TargetParameters.Add(new ParameterModel(param));
                }
                // Name-sorts the target list the same way as the source lists.
                MasterSetViewMapTemplate.TargetParameters = new ObservableCollection<ParameterModel>(MasterSetViewMapTemplate.TargetParameters.OrderBy(pm => pm.Name));
                t.RollBack();
            }

            // Created empty here; nothing in this class fills ViewTemplates or ScopeBoxTemplates.
            ViewTemplates = new ObservableCollection<ViewModel>();
            ScopeBoxTemplates = new ObservableCollection<ElementModel>();
            // Binding to the window itself lets the XAML bind directly to the dependency
            // properties declared above.
            DataContext = this;
        }

        /// <summary>
        /// The CLR wrappers below only call GetValue or SetValue. WPF bindings go straight to the
        /// dependency property, so logic placed in a setter would not run for bound updates.
        /// </summary>
        public bool IsProjectInfoEditable
        {
            get { return (bool)GetValue(IsProjectInfoEditableProperty); }
            set { SetValue(IsProjectInfoEditableProperty, value); }
        }

        public bool FlattenedSheetIsChecked
        {
            get { return (bool)GetValue(FlattenedSheetIsCheckedProperty); }
            set { SetValue(FlattenedSheetIsCheckedProperty, value); }
        }

        public bool SheetByElementIsChecked
        {
            get { return (bool)GetValue(SheetByElementIsCheckedProperty); }
            set { SetValue(SheetByElementIsCheckedProperty, value); }
        }

        public ObservableCollection<ViewModel> ViewTemplates
        {
            get { return (ObservableCollection<ViewModel>)GetValue(ViewTemplatesProperty); }
            set { SetValue(ViewTemplatesProperty, value); }
        }

        public ViewModel SelViewTemplate
        {
            get { return (ViewModel)GetValue(SelViewTemplateProperty); }
            set { SetValue(SelViewTemplateProperty, value); }
        }

        public ObservableCollection<ElementModel> ScopeBoxTemplates
        {
            get { return (ObservableCollection<ElementModel>)GetValue(ScopeBoxTemplatesProperty); }
            set { SetValue(ScopeBoxTemplatesProperty, value); }
        }

        public ElementModel SelScopeBoxTemplate
        {
            get { return (ElementModel)GetValue(SelScopeBoxTemplateProperty); }
            set { SetValue(SelScopeBoxTemplateProperty, value); }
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

        public ObservableCollection<Level> Levels
        {
            get { return (ObservableCollection<Level>)GetValue(LevelsProperty); }
            set { SetValue(LevelsProperty, value); }
        }

        public ObservableCollection<ExportDwgSetupModel> ExportDwgSetups
        {
            get { return (ObservableCollection<ExportDwgSetupModel>)GetValue(ExportDwgSetupsProperty); }
            set { SetValue(ExportDwgSetupsProperty, value); }
        }

        public ExportDwgSetupModel SelExportDwgSetup
        {
            get { return (ExportDwgSetupModel)GetValue(SelExportDwgSetupProperty); }
            set { SetValue(SelExportDwgSetupProperty, value); }
        }

        public ObservableCollection<ViewGroup> OriginalExportViewGroups
        {
            get { return (ObservableCollection<ViewGroup>)GetValue(OriginalExportViewGroupsProperty); }
            set { SetValue(OriginalExportViewGroupsProperty, value); }
        }

        public ObservableCollection<ViewGroup> ExportViewGroups
        {
            get { return (ObservableCollection<ViewGroup>)GetValue(ExportViewGroupsProperty); }
            set { SetValue(ExportViewGroupsProperty, value); }
        }

        public ObservableCollection<OptSetSettings> OptionSetSettings
        {
            get { return (ObservableCollection<OptSetSettings>)GetValue(OptionSetSettingsProperty); }
            set { SetValue(OptionSetSettingsProperty, value); }
        }

        public OptSetSettings SelOptSet
        {
            get { return (OptSetSettings)GetValue(SelOptSetProperty); }
            set { SetValue(SelOptSetProperty, value); }
        }

        public ObservableCollection<ViewGroup> MultiSelOptSetExportViewGroups
        {
            get { return (ObservableCollection<ViewGroup>)GetValue(MultiSelOptSetExportViewGroupsProperty); }

            set { SetValue(MultiSelOptSetExportViewGroupsProperty, value); }

        }

        public ObservableCollection<MasterSetViewMap> MasterSetViewMaps
        {
            get { return (ObservableCollection<MasterSetViewMap>)GetValue(MasterSetViewMapsProperty); }
            set { SetValue(MasterSetViewMapsProperty, value); }
        }

        public MasterSetViewMap MasterSetViewMapTemplate
        {
            get { return (MasterSetViewMap)GetValue(MasterSetViewMapTemplateProperty); }
            set { SetValue(MasterSetViewMapTemplateProperty, value); }
        }

        /// <summary>
        /// Detaching the DataContext drops the bindings to the window's collections once the window
        /// is closed.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            DataContext = null;
        }

        /// <summary>
        /// Setting DialogResult to true tells a ShowDialog caller that the user confirmed;
        /// Cancel_Click closes without setting it, so ShowDialog returns false there.
        /// </summary>
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(Ok_Click)}");
            DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(Cancel_Click)}");
            Close();
        }

        /// <summary>
        /// Wired to each export view checkbox. Checking a view first tests whether its name can
        /// form a file name; if not, the checkbox is cleared again.
        /// </summary>
        private void ExportView_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(ExportView_Click)}");
            CheckBox chk = (CheckBox)sender;
            ViewModel vm = (ViewModel)chk.DataContext;
            // Only a newly checked view is tested; unchecking needs no validation.
            if (vm.IsChecked == true)
            {
                // Check if export view has bad file path characters
                // To do so we will create a file using the view name. If it throws an error abort and display message
                var filePath = Path.GetTempPath() + Guid.NewGuid() + vm.View.Name;
                try
                {
                    // Disposing the created stream releases the handle so the following Delete can
                    // remove the probe file.
                    using (File.Create(filePath)) { };
                    File.Delete(filePath);
                }
                catch (Exception ex)
                {
                    // These exception types mean the name itself is unusable, so the user is told
                    // which characters are not allowed.
                    if (ex is ArgumentNullException || ex is NotSupportedException || ex is DirectoryNotFoundException)
                    {
                        MessageBox.Show("Export view name can't contain any of the following characters for export: \\ / : * ? \" < > |\r\n" +
                                        "\r\nPlease rename view to allow export.", "Invalid Export View Name", MessageBoxButton.OK, MessageBoxImage.Warning);
                        Logger.LogWarning(ex);
                    }
                    else if (ex is IOException || ex is UnauthorizedAccessException)
                    {
                        MessageBox.Show("Unable to validate export view name.\r\n" +
                                        "\r\nError: " + ex.Message,
                                        "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                        Logger.LogWarning(ex);
                    }
                    else
                    {
                        Logger.messageLogProvider.ShowErrorDialogForGeneralError();
                        Logger.LogError(nameof(ExportView_Click), ex);
                    }
                    // Any failure in the three branches leaves the view unchecked, so it is not
                    // marked for export.
                    chk.IsChecked = false;
                }
            }
        }

        /// <summary>
        /// For each option set selected in dgOptSets, sets the view whose element id matches vmSel
        /// to the given state and then recomputes its group. In each group only the first matching
        /// view is changed; later groups are still scanned.
        /// </summary>
        private void CheckSelOptSetsExportView(bool check, ViewModel vmSel)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckSelOptSetsExportView)}");
            foreach (OptSetSettings oss in dgOptSets.SelectedItems)
            {
                bool found = false;
                foreach (ViewGroup vg in oss.ExportViewGroups)
                {
                    foreach (ViewModel vmTmp in vg.Views)
                    {
                        if (vmTmp.View.Id.Value == vmSel.View.Id.Value)
                        {
                            vmTmp.IsChecked = check;

                            // Checking any view checks its group. Unchecking clears the group only
                            // when no checked view is left; for example, a group of three views
                            // with one checked becomes unchecked when that view is unchecked.
                            if (check == true)
                            {
                                var views = vg.Views.Where(vmTmp => vmTmp.IsChecked == true).ToList();
                                if (views.Count > 0)
                                {
                                    vg.IsChecked = true;
                                }
                            }
                            else
                            {
                                var views = vg.Views.Where(vmTmp => vmTmp.IsChecked == false).ToList();
                                if (views.Count == vg.Views.Count)
                                {
                                    vg.IsChecked = false;
                                }
                            }

                            found = true;
                            break;
                        }

                        if (found == true) break;
                    }
                }
            }
        }

        private void CheckAllSelOptSetsExportViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckAllSelOptSetsExportViews_Click)}");
            CheckAllSelOptSetsExportViews(true);
        }

        private void UncheckAllSelOptSetsExportViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(UncheckAllSelOptSetsExportViews_Click)}");
            CheckAllSelOptSetsExportViews(false);
        }

        /// <summary>
        /// Applies one state to every view and group in every selected option set, with no per-view
        /// validation.
        /// </summary>
        private void CheckAllSelOptSetsExportViews(bool check)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckAllSelOptSetsExportViews)}");
            foreach (OptSetSettings oss in dgOptSets.SelectedItems)
            {
                foreach (ViewGroup vg in oss.ExportViewGroups)
                {
                    foreach (ViewModel vmTmp in vg.Views)
                    {
                        vmTmp.IsChecked = check;
                    }

                    vg.IsChecked = check;
                }
            }
        }

        /// <summary>
        /// Reads the flattened-sheet and sheets-by-element flags stored on the project information
        /// element. A flag with no valid stored entity gets its default: false for flattened
        /// sheets, true for sheets by element.
        /// </summary>
        public void RefreshSheetExportSettings()
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(RefreshSheetExportSettings)}");
            bool? IsChecked = false;
            bool? IsChecked2 = false;

            // The project information element carries the extensible-storage entities for both
            // flags.
            var collector = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_ProjectInformation);
            var projectInfoEle = collector.ElementAtOrDefault(0);
            var revitProjectInfoDao = ElementDaoFactory.Create(projectInfoEle);
            var flattenedSheetIsChecked = revitProjectInfoDao.GetEntity(SchemaProvider.FlattenedSheetSchema());
            var sheetsByElementIsChecked = revitProjectInfoDao.GetEntity(SchemaProvider.SheetsByElementSchema());

            if (flattenedSheetIsChecked.IsValid())
                IsChecked = flattenedSheetIsChecked.Get<bool>(FieldFactory.CreateField(SchemaProvider.FlattenedSheetSchema(), "Value"));
            if (sheetsByElementIsChecked.IsValid())
                IsChecked2 = sheetsByElementIsChecked.Get<bool>(FieldFactory.CreateField(SchemaProvider.SheetsByElementSchema(), "Value"));

            // The value comes from SettingTools.GetBoolProjectSetting, and only when the entity
            // read above is valid.
            if (flattenedSheetIsChecked.IsValid())
                FlattenedSheetIsChecked = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema());
            else
                FlattenedSheetIsChecked = false;
            if (sheetsByElementIsChecked.IsValid())
                SheetByElementIsChecked = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.SheetsByElementSchema());
            else
                SheetByElementIsChecked = true;
        }


        /// <summary>
        /// Runs on both Checked and Unchecked of its toggle button and writes the bound
        /// SheetByElementIsChecked value straight to project storage, outside any transaction
        /// group.
        /// </summary>
        public void CheckSheetsByElementChecked(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckSheetsByElementChecked)}");
            SettingTools.SaveBoolProjectSetting(doc, SchemaProvider.SheetsByElementSchema(), SheetByElementIsChecked);

            return;
        }

        /// <summary>
        /// Same as CheckSheetsByElementChecked, but for the flattened-sheet flag.
        /// </summary>
        public void CheckFlattenedSheetsChecked(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckFlattenedSheetsChecked)}");
            SettingTools.SaveBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema(), FlattenedSheetIsChecked);

            return;
        }

        /// <summary>
        /// Saves export view groups, the DWG setup id, the view template id and the scope box id.
        /// When ShowErrors is true, ExtApp.thisApp is switched to roll back failures and log them
        /// in a new SolveLog, and the log is shown and cleared afterwards. RefreshViewSettings must
        /// have run first, because SelExportDwgSetup and OptionSetSettings are dereferenced here.
        /// </summary>
        public void SaveExportSheetSettings(bool ShowErrors)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(SaveExportSheetSettings)}");
            if (ShowErrors)
            {
                ExtApp.thisApp.RollBackFailures = true;
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
            }

            using (TransactionGroup tg = new TransactionGroup(doc, "Save View Settings"))
            {
                // The group collects the transactions made by the SettingTools calls below;
                // Assimilate merges them into a single undo entry.
                tg.Start();

                // Save Export Views
                SettingTools.SaveViewGroups(doc, ViewGroupType.ExportViews, ExportViewGroups.ToList(), OptionSetSettings.ToList());

                // Save Export Dwg Setup
                ElementId ExportDWGSettingsId = null;
                // The placeholder entry at index 0 wraps null, so choosing "none" stores a null id
                // and clears the setting.
                if (SelExportDwgSetup.ExportDWGSettings != null)
                    ExportDWGSettingsId = SelExportDwgSetup.ExportDWGSettings.Id;
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema(), ExportDWGSettingsId);

                // Save View Template
                ElementId viewTemplateId = null;
                // An entry without a view stores null, which clears a template saved earlier.
                if (SelViewTemplate.View != null)
                {
                    viewTemplateId = SelViewTemplate.View.Id;
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), viewTemplateId);
                }
                else
                {
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), null);
                }

                // Save Scope Box
                ElementId scopeBoxTemplateId = null;
                if (SelScopeBoxTemplate.Element != null)
                {
                    scopeBoxTemplateId = SelScopeBoxTemplate.Element.Id;
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), scopeBoxTemplateId);
                }
                else
                {
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), null);
                }

                tg.Assimilate();
            }

            if (ShowErrors)
            {
                ExtApp.thisApp.RollBackFailures = false;
                // Duplicate failure messages are removed before the log dialog is shown.
                if (ExtApp.thisApp.sl.RevitFailureMessages.Count > 0)
                {
                    ProjectTools.RemoveDuplicateFailureMessages();
                    FailureMessageLog fml = new FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages);
                    fml.ShowDialog();
                }
                // The shared log is dropped once shown, so nothing more is collected into it.
                ExtApp.thisApp.sl = null;
            }
        }

        /// <summary>
        /// Same saves as SaveExportSheetSettings. The try/finally restores RollBackFailures and
        /// shows and clears the log even if a save step throws.
        /// </summary>
        public void SaveViewSettings(bool ShowErrors)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(SaveViewSettings)}");
            if (ShowErrors)
            {
                ExtApp.thisApp.RollBackFailures = true;
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
            }

            try
            {
            using (TransactionGroup tg = new TransactionGroup(doc, "Save View Settings"))
            {
                tg.Start();
                // Save Export Views
                SettingTools.SaveViewGroups(doc, ViewGroupType.ExportViews, ExportViewGroups.ToList(), OptionSetSettings.ToList());

                // Save Export Dwg Setup
                ElementId ExportDWGSettingsId = null;
                if (SelExportDwgSetup.ExportDWGSettings != null)
                    ExportDWGSettingsId = SelExportDwgSetup.ExportDWGSettings.Id;
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema(), ExportDWGSettingsId);

                // Save View Template
                ElementId viewTemplateId = null;
                if (SelViewTemplate.View != null)
                {
                    viewTemplateId = SelViewTemplate.View.Id;
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), viewTemplateId);
                }
                else
                {
                    ElementId ElementIdToSave = null;
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), ElementIdToSave);
                }

                // Save Scope Box
                ElementId scopeBoxTemplateId = null;
                if (SelScopeBoxTemplate.Element != null)
                {
                    scopeBoxTemplateId = SelScopeBoxTemplate.Element.Id;
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), scopeBoxTemplateId);
                }
                else
                {
                    ElementId ElementIdToSave = null;
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), ElementIdToSave);
                }

                tg.Assimilate();
            }
            }
            finally
            {

            // The shared log exists only when ShowErrors was true, so the finally block touches it
            // only in that case.
            if (ShowErrors)
            {
                ExtApp.thisApp.RollBackFailures = false;
                if (ExtApp.thisApp.sl.RevitFailureMessages.Count > 0)
                {
                    ProjectTools.RemoveDuplicateFailureMessages();
                    FailureMessageLog fml = new FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages);
                    fml.ShowDialog();
                }
                ExtApp.thisApp.sl = null;
            }
            }
        }

        /// <summary>
        /// Same saves as SaveExportSheetSettings, except that the flattened-sheet flag is also
        /// stored as true, whatever the checkbox shows.
        /// </summary>
        public void SaveExportSettings(bool ShowErrors)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(SaveExportSettings)}");
            if (ShowErrors)
            {
                ExtApp.thisApp.RollBackFailures = true;
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
            }

            using (TransactionGroup tg = new TransactionGroup(doc, "Save View Settings"))
            {
                tg.Start();
                // Save Export Views
                SettingTools.SaveViewGroups(doc, ViewGroupType.ExportViews, ExportViewGroups.ToList(), OptionSetSettings.ToList());

                ElementId ExportDWGSettingsId = null;
                if (SelExportDwgSetup.ExportDWGSettings != null)
                    ExportDWGSettingsId = SelExportDwgSetup.ExportDWGSettings.Id;
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema(), ExportDWGSettingsId);

                // Save Flattend Sheets
                SettingTools.SaveBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema(), true);

                // Save View Template
                ElementId viewTemplateId = null;
                if (SelViewTemplate.View != null)
                {
                    viewTemplateId = SelViewTemplate.View.Id;
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), viewTemplateId);
                }
                else
                {
                    ElementId ElementIdToSave = null;
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), ElementIdToSave);
                }

                // Save Scope Box
                ElementId scopeBoxTemplateId = null;
                if (SelScopeBoxTemplate.Element != null)
                {
                    scopeBoxTemplateId = SelScopeBoxTemplate.Element.Id;
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), scopeBoxTemplateId);
                }
                else
                {
                    ElementId ElementIdToSave = null;
                    SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), ElementIdToSave);
                }

                tg.Assimilate();
            }

            if (ShowErrors)
            {
                ExtApp.thisApp.RollBackFailures = false;
                if (ExtApp.thisApp.sl.RevitFailureMessages.Count > 0)
                {
                    ProjectTools.RemoveDuplicateFailureMessages();
                    FailureMessageLog fml = new FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages);
                    fml.ShowDialog();
                }
                ExtApp.thisApp.sl = null;
            }
        }

        /// <summary>
        /// Rebuilds the view groups, option sets and DWG setup list from the XML file and the
        /// document. If the file cannot be read or parsed, the error is reported and the method
        /// returns before touching any collection, so the previous state stays shown.
        /// </summary>
        public void RefreshViewSettings()
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(RefreshViewSettings)}");
            XDocument xdoc;
            try
            {
                xdoc = GarbeRenXml.garbeRenXmlService.GetXdoc(lspecFile);
            }
            catch (FileNotFoundException fnfex)
            {
                Logger.HandleXmlFileError(lspecFile, "read", fnfex);
                return;
            }
            catch (IOException ioex)
            {
                Logger.HandleXmlFileError(lspecFile, "read", ioex);
                return;
            }
            catch (UnauthorizedAccessException uaex)
            {
                Logger.HandleXmlFileError(lspecFile, "read", uaex);
                return;
            }
            catch (XmlException xmlex)
            {
                Logger.HandleXmlFileError(lspecFile, "read", xmlex);
                return;
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Unexpected error in {nameof(MasterSetSettings)}.{nameof(RefreshViewSettings)}: {ex.Message}");
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading view settings");
                return;
            }

            // The same export and solve view lists feed both GetViewGroups calls, so the two
            // results share group and view order, which the index-based comparison in
            // ApplyViewSettingChangesCommand_CanExecute relies on.
            List<ViewModel> solveviews = SettingTools.GetSolveViews(doc, true);
            List<ViewModel> exportViews = SettingTools.GetExportViews(doc, true);
            OriginalExportViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdoc, doc, ViewGroupType.ExportViews, exportViews, solveviews, true));
            ExportViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdoc, doc, ViewGroupType.ExportViews, exportViews, solveviews, true));

            // Load Option Sets
            OptionSetSettings = new ObservableCollection<OptSetSettings>();

            // Each option set gets its own copy of every export group that has at least one
            // globally checked view. In a copy, a view is checked when its ExportOptionSets
            // contains that option set's Code. Example: views A (checked, sets [X]), B (checked,
            // none) and C (unchecked) give option set X a copy with A checked and B unchecked; C
            // is left out.
            foreach (var ost in GarbeRenXml.GetOptSets(xdoc))
            {
                OptSetSettings oss = new OptSetSettings(ost);
                foreach (ViewGroup vgTmp in ExportViewGroups) // using all exportviews
                {
                    var viewsTmp = vgTmp.Views.Where(vmTmp => vmTmp.IsChecked == true).ToList();
                    // Groups with no checked views are skipped, so every option set has the same
                    // list of groups.
                    if (viewsTmp.Count < 1) continue;
                    // The copy is constructed from the first checked view of the source group.
                    ViewGroup vg = new ViewGroup(viewsTmp.ElementAtOrDefault(0).View);
                    foreach (ViewModel vm in vgTmp.Views)
                    {
                        if (vm.IsChecked == true)
                        {
                            ViewModel vmAdd = new ViewModel(vm.View);
                            vg.Views.Add(vmAdd);

                            var osts = vm.ExportOptionSets.Where(ostTmp => ostTmp.Code == ost.Code).ToList();
                            if (osts.Count > 0) vmAdd.IsChecked = true;
                        }
                    }

                    var copyviewsTmp = vg.Views.Where(vmTmp => vmTmp.IsChecked == true).ToList();
                    // The copied group is checked only when at least one of its copied views
                    // belongs to this option set.
                    if (copyviewsTmp.ToList().Count > 0) vg.IsChecked = true;
                    oss.ExportViewGroups.Add(vg);
                }

                OptionSetSettings.Add(oss);
            }

            // With no option sets, SelOptSet keeps its previous value.
            if (OptionSetSettings.Count > 0) SelOptSet = OptionSetSettings[0];

            // Apply Export Dwg Setup
            var filter = new ElementClassFilter(typeof(ExportDWGSettings));
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector = collector.WherePasses(filter);

            // Clearing and re-adding the null placeholder first makes "no DWG setup" selectable
            // and the default, even when the document has no ExportDWGSettings.
            ExportDwgSetups.Clear();
            ExportDwgSetups.Add(new ExportDwgSetupModel(null));
            SelExportDwgSetup = ExportDwgSetups[0];

            foreach (ExportDWGSettings eds in collector)
            {
                ExportDwgSetups.Add(new ExportDwgSetupModel(eds));
            }

            // The stored id is matched to a list entry by element name. If the element no longer
            // exists or no name matches, the exception is caught and logged, and the placeholder
            // stays selected.
            var elemId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema());
            if (elemId != null)
            {
                var element = doc.GetElement(elemId);
                try
                {
                    SelExportDwgSetup = ExportDwgSetups.Where(edsTmp => edsTmp.Name == element.Name).ToList()[0];
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
        }

        
        /// <summary>
        /// Builds the merged view for a multi-selection. With fewer than two option sets selected
        /// the list stays empty. Otherwise the first selected set's groups are copied, and every
        /// other selected set is compared position by position. Any group or view whose state
        /// differs becomes null; once null, HasValue is false and it stays null.
        /// </summary>
        private void dgOptSets_SelectedCellsChanged(object sender, SelectedCellsChangedEventArgs e)
        {
            MultiSelOptSetExportViewGroups = new ObservableCollection<ViewGroup>();

            if (dgOptSets.SelectedItems.Count < 2) return;

            OptSetSettings ost = (OptSetSettings)dgOptSets.SelectedItems[0];

            foreach (ViewGroup vgTmp in ost.ExportViewGroups)
            {
                if (vgTmp.Views.Count < 1) continue;
                ViewGroup vg = new ViewGroup(vgTmp.Views[0].View);
                vg.IsChecked = vgTmp.IsChecked;
                foreach (ViewModel vm in vgTmp.Views)
                {
                    ViewModel vmCopy = new ViewModel(vm.View);
                    vmCopy.IsChecked = vm.IsChecked;
                    vg.Views.Add(vmCopy);
                }

                MultiSelOptSetExportViewGroups.Add(vg);
            }

            // Indexes j and k line up only because RefreshViewSettings builds every option set
            // from the same groups and views in the same order.
            for (int i = 1; i <= dgOptSets.SelectedItems.Count - 1; i++)
            {
                OptSetSettings otherost = (OptSetSettings)dgOptSets.SelectedItems[i];

                for (int j = 0; j <= otherost.ExportViewGroups.Count - 1; j++)
                {
                    ViewGroup tmp = MultiSelOptSetExportViewGroups[j];
                    ViewGroup othertmp = otherost.ExportViewGroups[j];

                    if (tmp.IsChecked.HasValue && othertmp.IsChecked.HasValue && tmp.IsChecked != othertmp.IsChecked) tmp.IsChecked = null;

                    for (int k = 0; k <= othertmp.Views.Count - 1; k++)
                    {
                        ViewModel tmpvm = tmp.Views[k];
                        ViewModel othertmpvm = othertmp.Views[k];

                        if (tmpvm.IsChecked.HasValue && othertmpvm.IsChecked.HasValue && tmpvm.IsChecked != othertmpvm.IsChecked) tmpvm.IsChecked = null;
                    }
                }
            }
        }

        /// <summary>
        /// Pushes the clicked group checkbox's new state down to all its views. The group's
        /// IsChecked is cast to bool, so it must hold a value when this runs.
        /// </summary>
        private void ExportViewGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(ExportViewGroup_Click)}");
            CheckBox chk = (CheckBox)sender;
            ViewGroup vgVg = (ViewGroup)chk.DataContext;
            vgVg.CheckAllViews((bool)vgVg.IsChecked, false);
        }

        /// <summary>
        /// Each new map is constructed from the template so that it starts with the parameter lists
        /// gathered in the constructor.
        /// </summary>
        private void AddMasterSetViewMap_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(AddMasterSetViewMap_Click)}");
            MasterSetViewMaps.Add(new MasterSetViewMap(MasterSetViewMapTemplate));
        }

        /// <summary>
        /// Checks every export group and view, testing each view name with the same temporary-file
        /// probe as ExportView_Click. Groups are checked even when some of their views fail. Each
        /// failing view shows its own message box and stays unchecked.
        /// </summary>
        private void CheckAllExportViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckAllExportViews_Click)}");
            foreach (ViewGroup vg in ExportViewGroups)
            {
                vg.IsChecked = true;
                foreach (ViewModel vm in vg.Views)
                {
                    string filePath = Path.GetTempPath() + Guid.NewGuid() + vm.View.Name;
                    try
                    {
                        // Check if export view has bad file path characters
                        // To do so we will create a file using the view name. If it throws an error abort and display message
                        using (File.Create(filePath)) { };
                        File.Delete(filePath);
                        vm.IsChecked = true;
                    }
                    catch (Exception ex)
                    {
                        if (ex is ArgumentNullException || ex is NotSupportedException || ex is DirectoryNotFoundException)
                        {
                            MessageBox.Show("Invalid Export View name '" + vm.View.Name + "'\r\n" +
                            "\r\nView name can't contain any of the following characters for export: \\ / : * ? \" < > |\r\n" +
                            "\r\nPlease rename view to allow export.", "Invalid Export View Name", MessageBoxButton.OK, MessageBoxImage.Warning);
                            Logger.LogWarning(ex);
                        }
                        else if (ex is IOException || ex is UnauthorizedAccessException)
                        {
                            MessageBox.Show("Unable to validate export view name '" + vm.View.Name + "'.\r\n" +
                                            "\r\nError: " + ex.Message,
                                            "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                            Logger.LogWarning(ex);
                        }
                        else
                        {
                            Logger.messageLogProvider.ShowErrorDialogForGeneralError();
                            Logger.LogError(nameof(CheckAllExportViews_Click), ex);
                        }
                        vm.IsChecked = false;
                    }
                }
            }
        }

        /// <summary>
        /// Unchecking needs no name validation, so groups and views are simply cleared.
        /// </summary>
        private void UncheckAllExportViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(UncheckAllExportViews_Click)}");
            foreach (ViewGroup vg in ExportViewGroups)
            {
                vg.IsChecked = false;
                vg.CheckAllViews(false, false);
            }
        }

        /// <summary>
        /// Each read of a command property returns a new RelayCommand wrapping the Execute and
        /// CanExecute pair below.
        /// </summary>
        public ICommand ApplyViewSettingChangesCommand
        {
            get { return new Helpers.RelayCommand(ApplyViewSettingChangesCommand_Execute, ApplyViewSettingChangesCommand_CanExecute); }
        }

        /// <summary>
        /// Returns true as soon as any view's check state differs from the baseline at the same
        /// group and view index, skipping null states. For example, a view that was unchecked in
        /// the XML and is now checked enables the command.
        /// </summary>
        private bool ApplyViewSettingChangesCommand_CanExecute(object obj)
        {
            for (int i = 0; i <= ExportViewGroups.Count - 1; i++)
            {
                for (int j = 0; j <= ExportViewGroups[i].Views.Count - 1; j++)
                {
                    bool? isChecked = ExportViewGroups[i].Views[j].IsChecked;
                    bool? originalIsChecked = OriginalExportViewGroups[i].Views[j].IsChecked;
                    if (isChecked.HasValue && originalIsChecked.HasValue && isChecked != originalIsChecked)
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Saving and then refreshing reloads OriginalExportViewGroups from the saved XML, so
        /// CanExecute turns false until the next edit.
        /// </summary>
        private void ApplyViewSettingChangesCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(ApplyViewSettingChangesCommand_Execute)}");
            SaveViewSettings(true);
            RefreshViewSettings();
        }

        public ICommand CheckSelOptSetsExportViewCommand
        {
            get { return new Helpers.RelayCommand(CheckSelOptSetsExportViewCommand_Execute, CheckSelOptSetsExportViewCommand_CanExecute); }
        }

        private bool CheckSelOptSetsExportViewCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// The command parameter must be the ViewModel of the clicked view.
        /// </summary>
        private void CheckSelOptSetsExportViewCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckSelOptSetsExportViewCommand_Execute)}");
            CheckSelOptSetsExportView(true, (ViewModel)obj);
        }

        public ICommand UncheckSelOptSetsExportViewCommand
        {
            get { return new Helpers.RelayCommand(UncheckSelOptSetsExportViewCommand_Execute, UncheckSelOptSetsExportViewCommand_CanExecute); }
        }

        private bool UncheckSelOptSetsExportViewCommand_CanExecute(object obj)
        {
            return true;
        }

        private void UncheckSelOptSetsExportViewCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(UncheckSelOptSetsExportViewCommand_Execute)}");
            CheckSelOptSetsExportView(false, (ViewModel)obj);
        }

        public ICommand CheckAllOptSetExportViewsCommand
        {
            get { return new Helpers.RelayCommand(CheckAllOptSetExportViewsCommand_Execute, CheckAllOptSetExportViewsCommand_CanExecute); }
        }

        private bool CheckAllOptSetExportViewsCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Acts on SelOptSet only, not on every option set selected in the grid.
        /// </summary>
        private void CheckAllOptSetExportViewsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckAllOptSetExportViewsCommand_Execute)}");
            foreach (ViewGroup vg in SelOptSet.ExportViewGroups)
            {
                vg.IsChecked = true;
                vg.CheckAllViews(true, false);
            }
        }

        public ICommand UncheckAllOptSetExportViewsCommand
        {
            get { return new Helpers.RelayCommand(UncheckAllOptSetExportViewsCommand_Execute, UncheckAllOptSetExportViewsCommand_CanExecute); }
        }

        private bool UncheckAllOptSetExportViewsCommand_CanExecute(object obj)
        {
            return true;
        }

        private void UncheckAllOptSetExportViewsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(UncheckAllOptSetExportViewsCommand_Execute)}");
            foreach (ViewGroup vg in SelOptSet.ExportViewGroups)
            {
                vg.IsChecked = false;
                vg.CheckAllViews(false, false);
            }
        }

        public ICommand ViewGroupClickCommand
        {
            get { return new Helpers.RelayCommand(x=>ViewGroupClickCommand_Execute((ViewGroup)x), ViewGroupClickCommand_CanExecute); }
        }

        private bool ViewGroupClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Same as ExportViewGroup_Click, but the group arrives as the command parameter instead of
        /// through the checkbox's DataContext.
        /// </summary>
        private void ViewGroupClickCommand_Execute(ViewGroup vg)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(ViewGroupClickCommand_Execute)}");
            vg.CheckAllViews((bool)vg.IsChecked, false);
        }

        public ICommand MultiExportViewClickCommand
        {
            get { return new Helpers.RelayCommand(MultiExportViewClickCommand_Execute, MultiExportViewClickCommand_CanExecute); }
        }

        private bool MultiExportViewClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Handles clicks in the merged multi-selection list. A group click copies the group's
        /// state, which may be null, to its own views and then to every group with the same Name in
        /// each selected option set. A view click copies the view's state to the views with the
        /// same ViewId in all selected option sets. Any other parameter type does nothing.
        /// </summary>
        private void MultiExportViewClickCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(MultiExportViewClickCommand_Execute)}");
            if (obj is ViewGroup)
            {
                ViewGroup vg = (ViewGroup)obj;
                foreach (ViewModel vm in vg.Views)
                {
                    vm.IsChecked = vg.IsChecked;
                }

                foreach (OptSetSettings oss in dgOptSets.SelectedItems)
                {
                    foreach (ViewGroup vgTmp in oss.ExportViewGroups)
                    {
                        if (vgTmp.Name == vg.Name)
                        {
                            vgTmp.IsChecked = vg.IsChecked;
                            foreach (ViewModel vmTmp in vgTmp.Views)
                            {
                                vmTmp.IsChecked = vg.IsChecked;
                            }
                        }
                    }
                }

                return;
            }

            if (obj is ViewModel)
            {
                ViewModel vm = (ViewModel)obj;

                foreach (OptSetSettings oss in dgOptSets.SelectedItems)
                {
                    foreach (ViewGroup vg in oss.ExportViewGroups)
                    {
                        foreach (ViewModel vmTmp in vg.Views)
                        {
                            if (vmTmp.ViewId == vm.ViewId)
                            {
                                vmTmp.IsChecked = vm.IsChecked;
                            }
                        }
                    }
                }
                return;
            }
        }

        public ICommand RemoveMasterSetViewMapCommand
        {
            get { return new Helpers.RelayCommand(x=>RemoveMasterSetViewMapCommand_Execute((MasterSetViewMap)x), RemoveMasterSetViewMapCommand_CanExecute); }
        }

        private bool RemoveMasterSetViewMapCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Removes the map passed as the command parameter; a map not in the list leaves
        /// MasterSetViewMaps unchanged.
        /// </summary>
        private void RemoveMasterSetViewMapCommand_Execute(MasterSetViewMap msvm)
        {
            Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(RemoveMasterSetViewMapCommand_Execute)}");
            MasterSetViewMaps.Remove(msvm);
        }

    }
}
