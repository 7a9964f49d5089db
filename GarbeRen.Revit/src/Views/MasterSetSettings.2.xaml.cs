/*
 * Hosts the WPF settings window for a Revit document's master set and export options, with the
 * window itself as its own binding source. The constructor fills the parameter lists of the
 * view-map template. It does so by creating a throwaway floor plan and sheet inside transactions
 * that are rolled back, so the document keeps no trace of them. RefreshViewSettings reads view
 * groups and option sets from the XML at lspecFile and builds three things: the editable
 * ExportViewGroups, a snapshot used to detect changes, and one filtered copy per option set. The
 * save methods write the current selections back as project settings inside a single
 * TransactionGroup. They dereference the selections that only RefreshViewSettings assigns, so it
 * must run first.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Logging;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Xml.Linq;
using System.Xml;
using System.IO;
using GarbeRen.Common.Models;
using ToggleButton = System.Windows.Controls.Primitives.ToggleButton;

namespace GarbeRen.Revit.Views;

public partial class MasterSetSettings : Window
{
    /// <summary>
    /// Path resolved once from the document in the constructor; RefreshViewSettings reads the view
    /// groups and option sets from this file on every refresh.
    /// </summary>
    public string lspecFile;
    /// <summary>
    /// Document that every collector, transaction and project-setting read or write in the window
    /// works against.
    /// </summary>
    private Document doc;


    #region Constructors

    /// <summary>
    /// Creates every bound collection before DataContext is set, so bindings never see a null list;
    /// the selection-related collections stay empty until RefreshViewSettings runs.
    /// </summary>
    public MasterSetSettings(Document _doc)
    {
        InitializeComponent();

        doc = _doc;
        // Resolved before anything else reads it; a later refresh will fail and log rather than
        // throw if this path cannot be read.
        lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

        IsProjectInfoEditable = true;
        ViewTextParameters = new ObservableCollection<Parameter>();
        ViewYesNoParameters = new ObservableCollection<Parameter>();
        Levels = new ObservableCollection<Level>();
        ExportViewGroups = new ObservableCollection<ViewGroup>();
        ExportDwgSetups = new ObservableCollection<ExportDwgSetupModel>();
        MasterSetViewMaps = new ObservableCollection<MasterSetViewMap>();
        // Prototype whose parameter lists are copied into each new map by
        // AddMasterSetViewMap_Click; built here with a null source.
        MasterSetViewMapTemplate = new MasterSetViewMap(null);

        // The transaction exists only so a floor plan and a sheet can be created to read their
        // parameter lists; it is rolled back at the end, leaving no new elements behind.
        using (Transaction t = new Transaction(doc, "temp"))
        {
            t.Start();
            FilteredElementCollector fec = new FilteredElementCollector(doc);
            fec.WhereElementIsNotElementType().OfClass(typeof(Level));
            // The plan is created on the first non-type Level the collector returns, using the
            // document's default floor plan view type.
            ViewPlan vp = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), fec.ElementAtOrDefault(0).Id);
            foreach (Parameter p in vp.GetOrderedParameters())
            {
                // Parameters with StorageType.None hold no value, so they are not offered as
                // sources.
                if (p.StorageType != StorageType.None)
                    MasterSetViewMapTemplate.SourceViewParameters.Add(new ParameterModel(p));
            }

            // Replaces the collection with a name-sorted copy rather than sorting in place, so the
            // bound list appears alphabetically.
            MasterSetViewMapTemplate.SourceViewParameters =
                new ObservableCollection<ParameterModel>(MasterSetViewMapTemplate.SourceViewParameters
                    .OrderBy(pm => pm.Name));

            // GET ALL SHEET PARAMETERS

            ViewSheet vs = ViewSheet.Create(doc, ElementId.InvalidElementId);
            // Passing InvalidElementId creates a sheet without a title block, which is enough to
            // enumerate the sheet's own parameters.
            foreach (Parameter p in vs.GetOrderedParameters())
            {
                if (p.StorageType != StorageType.None)
                    MasterSetViewMapTemplate.SourceSheetParameters.Add(new ParameterModel(p));
            }

            MasterSetViewMapTemplate.SourceSheetParameters =
                new ObservableCollection<ParameterModel>(MasterSetViewMapTemplate.SourceSheetParameters
                    .OrderBy(pm => pm.Name));
            // Rolling back discards both the temporary plan and the temporary sheet.
            t.RollBack();
        }

        // A second throwaway plan supplies the target list: only writable parameters stored as
        // Double, String or Integer, so ElementId-valued parameters such as a view's template
        // never appear as targets.
        using (Transaction t = new Transaction(doc, "temp"))
        {
            t.Start();
            FilteredElementCollector fec = new FilteredElementCollector(doc);
            fec.WhereElementIsNotElementType().OfClass(typeof(Level));
            ViewPlan vp = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), fec.ElementAtOrDefault(0).Id);
            foreach (Parameter p in vp.GetOrderedParameters())
            {
                if (p.IsReadOnly) continue;
                if (p.StorageType == StorageType.Double || p.StorageType == StorageType.String || p.StorageType == StorageType.Integer)
                {
                    // These four built-in parameters are left out of the targets even though they
                    // pass the storage and read-only checks.
                    if (p.Id.Value != (long)BuiltInParameter.ELEM_LINETYPE_PARAM &&
                        p.Id.Value != (long)BuiltInParameter.VIEWER_SHOW_CALLOUT &&
                        p.Id.Value != (long)BuiltInParameter.VIEWER_INITIAL_PAGE &&
                        p.Id.Value != (long)BuiltInParameter.VIEWER_INITIAL_ZOOM)
                        MasterSetViewMapTemplate.TargetParameters.Add(new ParameterModel(p));
                }
            }

            // Sorted by name the same way as the source lists.
            MasterSetViewMapTemplate.TargetParameters =
                new ObservableCollection<ParameterModel>(
                    MasterSetViewMapTemplate.TargetParameters.OrderBy(pm => pm.Name));
            t.RollBack();
        }

        // Filled by RefreshViewSettings, which replaces both collections with new ones headed by
        // an empty "none" entry.
        ViewTemplates = new ObservableCollection<ViewModel>();
        ScopeBoxTemplates = new ObservableCollection<ElementModel>();

        // Binding to the window itself lets the XAML reach all the dependency properties declared
        // below.
        DataContext = this;
    }

    #endregion

    #region View Settings Tab

    #region bindable properties

    /// <summary>
    /// Bound flag for the project-info controls; the constructor sets it to true.
    /// </summary>
    public bool IsProjectInfoEditable
    {
        get => (bool)GetValue(IsProjectInfoEditableProperty);
        set => SetValue(IsProjectInfoEditableProperty, value);
    }

    public static readonly DependencyProperty IsProjectInfoEditableProperty =
        DependencyProperty.Register("IsProjectInfoEditable",
            typeof(bool), typeof(MasterSetSettings));

    /// <summary>
    /// Checkbox state loaded by RefreshSheetExportSettings and written back to the project by
    /// CheckFlattenedSheetsChecked.
    /// </summary>
    public bool FlattenedSheetIsChecked
    {
        get { return (bool)GetValue(FlattenedSheetIsCheckedProperty); }
        set { SetValue(FlattenedSheetIsCheckedProperty, value); }
    }

    public static readonly DependencyProperty FlattenedSheetIsCheckedProperty =
        DependencyProperty.Register("FlattenedSheetIsChecked",
            typeof(bool), typeof(MasterSetSettings));

    /// <summary>
    /// Checkbox state loaded by RefreshSheetExportSettings, defaulting to true when nothing is
    /// stored, and written back by CheckSheetsByElementChecked.
    /// </summary>
    public bool SheetByElementIsChecked
    {
        get { return (bool)GetValue(SheetByElementIsCheckedProperty); }
        set { SetValue(SheetByElementIsCheckedProperty, value); }
    }

    public static readonly DependencyProperty SheetByElementIsCheckedProperty =
        DependencyProperty.Register("SheetByElementIsChecked",
            typeof(bool), typeof(MasterSetSettings));


    public ObservableCollection<ViewModel> ViewTemplates
    {
        get => (ObservableCollection<ViewModel>)GetValue(ViewTemplatesProperty);
        set => SetValue(ViewTemplatesProperty, value);
    }

    public static readonly DependencyProperty ViewTemplatesProperty =
        DependencyProperty.Register("ViewTemplates",
            typeof(ObservableCollection<ViewModel>), typeof(MasterSetSettings));


    /// <summary>
    /// Selected entry of ViewTemplates; the first entry wraps no view, and choosing it makes the
    /// save methods store a null template id.
    /// </summary>
    public ViewModel SelViewTemplate
    {
        get => (ViewModel)GetValue(SelViewTemplateProperty);
        set => SetValue(SelViewTemplateProperty, value);
    }

    public static readonly DependencyProperty SelViewTemplateProperty =
        DependencyProperty.Register("SelViewTemplate",
            typeof(ViewModel), typeof(MasterSetSettings));


    public ObservableCollection<ElementModel> ScopeBoxTemplates
    {
        get => (ObservableCollection<ElementModel>)GetValue(ScopeBoxTemplatesProperty);
        set => SetValue(ScopeBoxTemplatesProperty, value);
    }

    public static readonly DependencyProperty ScopeBoxTemplatesProperty =
        DependencyProperty.Register("ScopeBoxTemplates",
            typeof(ObservableCollection<ElementModel>), typeof(MasterSetSettings));


    /// <summary>
    /// Selected entry of ScopeBoxTemplates; the first entry wraps no element and saves as a null
    /// scope box id.
    /// </summary>
    public ElementModel SelScopeBoxTemplate
    {
        get => (ElementModel)GetValue(SelScopeBoxTemplateProperty);
        set => SetValue(SelScopeBoxTemplateProperty, value);
    }

    public static readonly DependencyProperty SelScopeBoxTemplateProperty =
        DependencyProperty.Register("SelScopeBoxTemplate",
            typeof(ElementModel), typeof(MasterSetSettings));


    public ObservableCollection<Parameter> ViewTextParameters
    {
        get => (ObservableCollection<Parameter>)GetValue(ViewTextParametersProperty);
        set => SetValue(ViewTextParametersProperty, value);
    }

    public static readonly DependencyProperty ViewTextParametersProperty =
        DependencyProperty.Register("ViewTextParameters",
            typeof(ObservableCollection<Parameter>), typeof(MasterSetSettings));


    public ObservableCollection<Parameter> ViewYesNoParameters
    {
        get => (ObservableCollection<Parameter>)GetValue(ViewYesNoParametersProperty);
        set => SetValue(ViewYesNoParametersProperty, value);
    }

    public static readonly DependencyProperty ViewYesNoParametersProperty =
        DependencyProperty.Register("ViewYesNoParameters",
            typeof(ObservableCollection<Parameter>), typeof(MasterSetSettings));

    public ObservableCollection<Level> Levels
    {
        get => (ObservableCollection<Level>)GetValue(LevelsProperty);
        set => SetValue(LevelsProperty, value);
    }

    public static readonly DependencyProperty LevelsProperty =
        DependencyProperty.Register("Levels",
            typeof(ObservableCollection<Level>), typeof(MasterSetSettings));

    #endregion
    #region event handling

    /// <summary>
    /// Clearing DataContext detaches the bindings from this window's collections and the Revit
    /// objects they hold once the window is closed.
    /// </summary>
    private void Window_Closed(object sender, EventArgs e)
    {
        DataContext = null;
    }

    /// <summary>
    /// Reads the project-information element's two setting entities and sets both checkboxes from
    /// them, falling back to defaults when an entity is missing. For example, in a project with
    /// neither entity stored, flattened sheets shows unchecked and sheets-by-element shows checked.
    /// </summary>
    public void RefreshSheetExportSettings()
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(RefreshSheetExportSettings)}");

        bool sheetByElement = false;
        bool flattenedSheets = false;

        FilteredElementCollector fec = new FilteredElementCollector(doc);
        fec.OfCategory(BuiltInCategory.OST_ProjectInformation);
        Element projectInfo = fec.ElementAtOrDefault(0);
        IElementDao projectInfoDao = ElementDaoFactory.Create(projectInfo);
        IEntityDao entityFlattenedSheet = projectInfoDao.GetEntity(SchemaProvider.FlattenedSheetSchema());
        IEntityDao entitySheetsByElement = projectInfoDao.GetEntity(SchemaProvider.SheetsByElementSchema());

        if (entityFlattenedSheet.IsValid())
            flattenedSheets = entityFlattenedSheet.Get<bool>(FieldFactory.CreateField(SchemaProvider.FlattenedSheetSchema(), "Value"));

        if (entitySheetsByElement.IsValid())
            sheetByElement = entitySheetsByElement.Get<bool>(FieldFactory.CreateField(SchemaProvider.SheetsByElementSchema(), "Value"));

        // An existing entity means a stored value can be read through SettingTools; without one,
        // the checkbox takes a fixed default.
        if (entityFlattenedSheet.IsValid())
            FlattenedSheetIsChecked = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema());
        else
        {
            FlattenedSheetIsChecked = false;
        }

        if (entitySheetsByElement.IsValid())
            SheetByElementIsChecked = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.SheetsByElementSchema());
        else
        {
            // Sheets-by-element defaults to on, unlike flattened sheets, which defaults to off.
            SheetByElementIsChecked = true;
        }
    }


    /// <summary>
    /// Persists the bound property straight to the project on each Checked event, without waiting
    /// for OK.
    /// </summary>
    public void CheckSheetsByElementChecked(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckSheetsByElementChecked)}");
        SettingTools.SaveBoolProjectSetting(doc, SchemaProvider.SheetsByElementSchema(), SheetByElementIsChecked);
    }

    /// <summary>
    /// Same immediate write as the sheets-by-element handler, for the flattened-sheet setting.
    /// </summary>
    public void CheckFlattenedSheetsChecked(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckFlattenedSheetsChecked)}");
        SettingTools.SaveBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema(), FlattenedSheetIsChecked);
    }

    /// <summary>
    /// Writes the export view groups and the three selections (DWG setup, view template, scope box)
    /// as project settings. When ShowErrors is true, failures are gathered into a fresh SolveLog
    /// while RollBackFailures is on, then shown once after the group completes. SelExportDwgSetup,
    /// SelViewTemplate and SelScopeBoxTemplate must already be set by RefreshViewSettings.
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
            tg.Start();

            //save export views

            SettingTools.SaveViewGroups(doc, ViewGroupType.ExportViews, ExportViewGroups.ToList(), OptionSetSettings.ToList());

            //save selected dwg export setup to document
            ElementId id = null;
            // The "none" entry at the head of ExportDwgSetups carries no settings element, so
            // choosing it stores a null id.
            if (SelExportDwgSetup.ExportDWGSettings != null)
                id = SelExportDwgSetup.ExportDWGSettings.Id;
            SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema(), id);

            ElementId id2 = null;
            // A null View marks the "none" template entry; null is saved in that case, so an
            // earlier choice is overwritten rather than kept.
            if (SelViewTemplate.View != null)
            {
                id2 = SelViewTemplate.View.Id;
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), id2);
            }
            else
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), null);

            ElementId id3 = null;
            if (SelScopeBoxTemplate.Element != null)
            {
                id3 = SelScopeBoxTemplate.Element.Id;
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), id3);
            }
            else
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), null);

            // Assimilate merges every inner save into one undoable operation named "Save View
            // Settings".
            tg.Assimilate();
        }

        // Turns failure rollback off again and shows the collected Revit failure messages only if
        // there were any.
        if (ShowErrors)
        {
            ExtApp.thisApp.RollBackFailures = false;
            if (ExtApp.thisApp.sl.RevitFailureMessages.Count > 0)
            {
                // Duplicates are removed before the log dialog is built, so each repeated failure
                // appears once.
                ProjectTools.RemoveDuplicateFailureMessages();
                FailureMessageLog fml = new FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages);
                fml.ShowDialog();
            }

            // Clearing the log ends collection, so later operations do not append to this dialog's
            // messages.
            ExtApp.thisApp.sl = null;
        }
    }

    /// <summary>
    /// Performs the same writes as SaveExportSheetSettings, but inside try/finally, so the failure
    /// flag is reset and collected messages are shown even when a save throws.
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

            //save export views

            SettingTools.SaveViewGroups(doc, ViewGroupType.ExportViews, ExportViewGroups.ToList(), OptionSetSettings.ToList());

            //save selected dwg export setup
            ElementId id = null;
            if (SelExportDwgSetup.ExportDWGSettings != null)
                id = SelExportDwgSetup.ExportDWGSettings.Id;
            SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema(), id);

            ElementId id2 = null;
            if (SelViewTemplate.View != null)
            {
                id2 = SelViewTemplate.View.Id;
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), id2);
            }
            else
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), null);

            ElementId id3 = null;
            if (SelScopeBoxTemplate.Element != null)
            {
                id3 = SelScopeBoxTemplate.Element.Id;
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), id3);
            }
            else
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), null);

            tg.Assimilate();
        }
        }
        finally
        {

        // Runs whether or not the transaction group finished, so RollBackFailures cannot stay on
        // after an exception.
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
    /// Performs the same writes as the other save methods and additionally forces the
    /// flattened-sheet project setting to true, whatever the checkbox shows.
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

            //save export views

            SettingTools.SaveViewGroups(doc, ViewGroupType.ExportViews, ExportViewGroups.ToList(), OptionSetSettings.ToList());

            //save selected dwg export setup

            ElementId id = null;
            if (SelExportDwgSetup.ExportDWGSettings != null)
                id = SelExportDwgSetup.ExportDWGSettings.Id;

            SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema(), id);

            // Written inside the same transaction group, so it is undone together with the other
            // settings.
            SettingTools.SaveBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema(), true);

            ElementId id2 = null;
            if (SelViewTemplate.View != null)
            {
                id2 = SelViewTemplate.View.Id;
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), id2);
            }
            else
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema(), null);

            ElementId id3 = null;
            if (SelScopeBoxTemplate.Element != null)
            {
                id3 = SelScopeBoxTemplate.Element.Id;
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), id3);
            }
            else
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema(), null);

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
    /// Reloads everything the view and set tabs show from the XML file and the document's stored
    /// project settings. If the XML cannot be read, the method logs the error and returns early,
    /// leaving every collection and selection as it was.
    /// </summary>
    public void RefreshViewSettings()
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(RefreshViewSettings)}");

        //load view settings
        XDocument xdocLsPsec;
        // File, IO, permission and XML parse errors are each passed to HandleXmlFileError with the
        // "read" action, so they share a single reporting path.
        try
        {
            xdocLsPsec = GarbeRenXml.garbeRenXmlService.GetXdoc(lspecFile);
        }
        catch (FileNotFoundException fnfe)
        {
            Logger.HandleXmlFileError(lspecFile, "read", fnfe);
            return;
        }
        catch (IOException ioe)
        {
            Logger.HandleXmlFileError(lspecFile, "read", ioe);
            return;
        }
        catch (UnauthorizedAccessException uae)
        {
            Logger.HandleXmlFileError(lspecFile, "read", uae);
            return;
        }
        catch (XmlException xe)
        {
            Logger.HandleXmlFileError(lspecFile, "read", xe);
            return;
        }
        catch (Exception e)
        {
            // Any other exception is logged as a warning and shown through the general error
            // dialog instead of propagating out of the window.
            Logger.LogWarning($"Unexpected error in {nameof(MasterSetSettings)}.{nameof(RefreshViewSettings)}: {e.Message}");
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading view settings");
            return;
        }
        // Both view lists feed GetViewGroups; the true argument is passed identically to both
        // calls.
        List<ViewModel> solveViews = SettingTools.GetSolveViews(doc, true);
        List<ViewModel> exportViews = SettingTools.GetExportViews(doc, true);

        // Built by the same call and arguments as ExportViewGroups, so the two line up by index;
        // ApplyViewSettingChangesCommand_CanExecute compares against this snapshot to spot edits.
        OriginalExportViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdocLsPsec, doc, ViewGroupType.ExportViews, exportViews, solveViews, true));
        ExportViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetViewGroups(xdocLsPsec, doc, ViewGroupType.ExportViews, exportViews, solveViews, true));
        OptionSetSettings = new ObservableCollection<OptSetSettings>();

        // Each option set receives copies of only the checked export views, and a copied view is
        // checked when the original's ExportOptionSets contain the set's code. Example: a group
        // holds view A (checked, sets {X}) and view B (unchecked). The copy for X holds A,
        // checked, and marks the group checked; the copy for Y holds only A, unchecked.
        foreach (OptSet opt in GarbeRenXml.GetOptSets(xdocLsPsec))
        {
            OptSetSettings ostNew = new OptSetSettings(opt);

            foreach (ViewGroup vgExp in ExportViewGroups)
            {
                // Groups with no checked view are skipped, so an option set's group list can be
                // shorter than ExportViewGroups.
                if (vgExp.Views.Where(vmTmp => vmTmp.IsChecked == true).Count() < 1) continue;
                // The copied group is constructed from the first checked view of the original.
                ViewGroup vgNew = new ViewGroup(vgExp.Views.Where(vmTmp => vmTmp.IsChecked == true).ElementAtOrDefault(0).View);
                foreach (ViewModel vmExp in vgExp.Views)
                {
                    if (vmExp.IsChecked != true) continue;
                    ViewModel vmNew = new ViewModel(vmExp.View);
                    vgNew.Views.Add(vmNew);

                    if (vmExp.ExportOptionSets.Where(ostTmp => ostTmp.Code == opt.Code).Count() < 1) continue;
                    vmNew.IsChecked = true;
                }

                // A copied group is marked checked as soon as any of its copied views is.
                if (vgNew.Views.Where(vmTmp => vmTmp.IsChecked == true).ToList().Count > 0) vgNew.IsChecked = true;
                ostNew.ExportViewGroups.Add(vgNew);
            }

            OptionSetSettings.Add(ostNew);

        }

        // Selects the first option set when any exist; with none, SelOptSet keeps its previous
        // value.
        if (OptionSetSettings.Count > 0)
            SelOptSet = OptionSetSettings[0];

        //create export dwg setup collection and assign pickup
        ElementClassFilter ecfExportDWGSettings = new ElementClassFilter(typeof(ExportDWGSettings));
        FilteredElementCollector fecExportDWGSettings = new FilteredElementCollector(doc);
        fecExportDWGSettings = fecExportDWGSettings.WherePasses(ecfExportDWGSettings);
        // Rebuilt in place, with a null-wrapping "none" entry first that also serves as the
        // selection when no stored setup matches.
        ExportDwgSetups.Clear();
        ExportDwgSetups.Add(new ExportDwgSetupModel(null));
        SelExportDwgSetup = ExportDwgSetups[0];
        foreach (ExportDWGSettings eds in fecExportDWGSettings)
        {
            ExportDwgSetups.Add(new ExportDwgSetupModel(eds));
        }

        //select export dwg export setup
        ElementId id = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.ExportDWGSettingsSchema());
        // The stored id is resolved to an element and matched by name. A deleted element or an
        // unmatched name raises an exception inside the try, which is logged, and the "none"
        // selection stays.
        if (id != null)
        {
            Element element = doc.GetElement(id);
            try
            {
                SelExportDwgSetup = ExportDwgSetups.Where(edsTmp => edsTmp.Name == element.Name).ToList()[0];
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        //create view template and scope box template collections ("none" first) and assign pickup
        ViewTemplates = new ObservableCollection<ViewModel> { new ViewModel() };
        // Only views flagged as templates are listed, after the "none" entry.
        foreach (View v in new FilteredElementCollector(doc).OfClass(typeof(View)).Cast<View>().Where(t => t.IsTemplate))
            ViewTemplates.Add(new ViewModel(v));
        ScopeBoxTemplates = new ObservableCollection<ElementModel> { new ElementModel() };
        // OST_VolumeOfInterest is the scope box category; element types are excluded so only
        // placed scope boxes are listed.
        foreach (Element sb in new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_VolumeOfInterest).WhereElementIsNotElementType())
            ScopeBoxTemplates.Add(new ElementModel(sb));
        ElementId viewTemplateId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionSetViewTemplateSchema());
        // Matches the stored id by numeric value and falls back to the "none" entry when nothing
        // matches.
        SelViewTemplate = ViewTemplates.FirstOrDefault(vm => vm.ViewId == viewTemplateId?.Value) ?? ViewTemplates[0];
        ElementId scopeBoxId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionSetScopeBoxSchema());
        // Same lookup and fallback for the stored scope box.
        SelScopeBoxTemplate = ScopeBoxTemplates.FirstOrDefault(em => em.ElementId == scopeBoxId?.Value) ?? ScopeBoxTemplates[0];
    }


    /// <summary>
    /// When a view is checked for export, its name is tested as a file name by creating and
    /// deleting a temp file. A failure shows a warning and unchecks the box. Example: the view
    /// "Level 1/North" makes the path point into a non-existent "&lt;guid&gt;Level 1" folder,
    /// raising DirectoryNotFoundException, so the invalid-name message appears.
    /// </summary>
    private void ExportView_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(ExportView_Click)}");
        CheckBox cbThis = (CheckBox)sender;
        ViewModel vmThis = (ViewModel)cbThis.DataContext;
        if (vmThis.IsChecked == true)
        {
            // The GUID prefix keeps the probe file unique and stops it from colliding with
            // existing temp files.
            string fileName = Path.GetTempPath() + Guid.NewGuid().ToString() + vmThis.View.Name;

            try
            {
                using (FileStream fs = File.Create(fileName))
                {
                }

                // Only whether creation succeeded matters, so the empty probe file is removed
                // straight away.
                File.Delete(fileName);
            }
            catch (Exception ex)
            {
                // These exception types come from characters that cannot appear in a path, so the
                // user is asked to rename the view.
                if (ex is ArgumentNullException || ex is NotSupportedException || ex is DirectoryNotFoundException)
                {
                    //text contains illegal path characters
                    MessageBox.Show(
                        $"Export view name can't contain any of the following characters for export: \\ / : * ? \" < > |\r\n\r\nPlease rename view to allow export.",
                        $"Invalid Export View Name",
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                    Logger.LogWarning(ex);
                }
                else if (ex is IOException || ex is UnauthorizedAccessException)
                {
                    MessageBox.Show($"Unable to validate export view name.\r\n\r\nError: {ex.Message}",
                        "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    Logger.LogWarning(ex);
                }
                else
                {
                    Logger.messageLogProvider.ShowErrorDialogForGeneralError();
                    Logger.LogError("ExportView_Click", ex);
                }

                // Unchecking the box reverts the click, so a view whose name fails the test does
                // not stay selected for export.
                cbThis.IsChecked = false;
                return;
            }
        }
    }

    /// <summary>
    /// Sets one view's state in every option set selected in dgOptSets, matching by element id.
    /// Checking marks the parent group checked; unchecking clears the group only when every view is
    /// explicitly false, so a null (mixed) view keeps the group checked.
    /// </summary>
    private void CheckSelOptSetsExportView(bool check, ViewModel vmSel)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckSelOptSetsExportView)}");
        //check or uncheck export view for selected opt sets and parent view group

        foreach (OptSetSettings oss in dgOptSets.SelectedItems)
        {
            //look for view in opt sets
            foreach (ViewGroup vg in oss.ExportViewGroups)
            {
                foreach (ViewModel vm in vg.Views)
                {
                    if (vm.View.Id.Value == vmSel.View.Id.Value)
                    {
                        //found view in selected opt set
                        vm.IsChecked = check;

                        //set parent, child, parent flags appropriately
                        if (check)
                        {
                            if (vg.Views.Where(vmTmp => vmTmp.IsChecked == true).Count() >
                                0) vg.IsChecked = true;
                        }
                        else
                        {
                            if (vg.Views.Where(vmTmp => vmTmp.IsChecked == false).Count() ==
                                vg.Views.Count) vg.IsChecked = false;
                        }

                        // Stops scanning the current group after the match; the remaining groups
                        // of the same option set are still searched.
                        break;
                    }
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
    /// Sets every view and every group in all selected option sets to the same state, with no name
    /// validation.
    /// </summary>
    private void CheckAllSelOptSetsExportViews(bool check)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckAllSelOptSetsExportViews)}");
        foreach (OptSetSettings oss in dgOptSets.SelectedItems)
        {
            foreach (ViewGroup vg in oss.ExportViewGroups)
            {
                foreach (ViewModel vm in vg.Views)
                {
                    vm.IsChecked = check;
                }

                vg.IsChecked = check;
            }
        }
    }

    /// <summary>
    /// Applies the group checkbox's new value to all of its views through CheckAllViews.
    /// </summary>
    private void ExportViewGroup_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(ExportViewGroup_Click)}");
        CheckBox cbThis = (CheckBox)sender;
        ViewGroup vgThis = (ViewGroup)cbThis.DataContext;
        vgThis.CheckAllViews(vgThis.IsChecked.Value);
    }

    /// <summary>
    /// Marks every group checked, then checks each view only if its name passes the same temp-file
    /// test as ExportView_Click. A view that fails shows a message naming it and stays unchecked,
    /// while its group remains checked.
    /// </summary>
    private void CheckAllExportViews_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckAllExportViews_Click)}");
        //validate all views for export name requirements...
        foreach (ViewGroup vg in ExportViewGroups)
        {
            vg.IsChecked = true;
            foreach (ViewModel vm in vg.Views)
            {
                string fileName = Path.GetTempPath() + Guid.NewGuid().ToString() + vm.View.Name;

                try
                {
                    using (FileStream fs = File.Create(fileName))
                    {
                    }

                    File.Delete(fileName);
                    vm.IsChecked = true;
                }
                catch (Exception ex)
                {
                    if (ex is ArgumentNullException || ex is NotSupportedException ||
                        ex is DirectoryNotFoundException)
                    {
                        //text contains illegal path characters
                        MessageBox.Show(
                            $"Invalid Export View name '{vm.View.Name}'\r\n\r\nView name can't contain any of the following characters for export: \\ / : * ? \" < > |\r\n\r\nPlease rename view to allow export.",
                            $"Invalid Export View Name",
                            MessageBoxButton.OK, MessageBoxImage.Warning);
                        Logger.LogWarning(ex);
                    }
                    else if (ex is IOException || ex is UnauthorizedAccessException)
                    {
                        MessageBox.Show($"Unable to validate export view name '{vm.View.Name}'.\r\n\r\nError: {ex.Message}",
                            "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                        Logger.LogWarning(ex);
                    }
                    else
                    {
                        Logger.messageLogProvider.ShowErrorDialogForGeneralError();
                        Logger.LogError("CheckAllExportViews_Click", ex);
                    }

                    vm.IsChecked = false;
                }
            }
        }
    }

    /// <summary>
    /// Clears every group and its views; no validation is needed when unchecking.
    /// </summary>
    private void UncheckAllExportViews_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(UncheckAllExportViews_Click)}");
        foreach (ViewGroup vg in ExportViewGroups)
        {
            vg.IsChecked = false;
            vg.CheckAllViews(false);
        }
    }
    #endregion

    #region commands

    //ApplyViewSettingChanges
    public ICommand ApplyViewSettingChangesCommand
    {
        // A new RelayCommand is built on every read of the property, so each binding gets its own
        // instance.
        get { return new RelayCommand((obj) => ApplyViewSettingChangesCommand_Execute(obj), (obj) => ApplyViewSettingChangesCommand_CanExecute(obj)); }
    }

    /// <summary>
    /// Compares the check state of each view with the snapshot at the same group and view index,
    /// returning true at the first difference; null on either side is skipped. Example: if group 0,
    /// view 1 loaded as false and is now true, Apply becomes enabled.
    /// </summary>
    private bool ApplyViewSettingChangesCommand_CanExecute(object obj)
    {
        for (int i = 0; i < ExportViewGroups.Count; i++)
        {
            for (int j = 0; j < ExportViewGroups[i].Views.Count; j++)
            {
                if (ExportViewGroups[i].Views[j].IsChecked is bool current &&
                    OriginalExportViewGroups[i].Views[j].IsChecked is bool original &&
                    current != original)
                    return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Refreshing after the save rebuilds the snapshot, so CanExecute returns false until the next
    /// edit.
    /// </summary>
    private void ApplyViewSettingChangesCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(ApplyViewSettingChangesCommand_Execute)}");
        SaveViewSettings(true);
        RefreshViewSettings();
    }

    //CheckSelOptSetsExportView
    public ICommand CheckSelOptSetsExportViewCommand
    {
        get { return new RelayCommand((obj) => CheckSelOptSetsExportViewCommand_Execute(obj), (obj) => CheckSelOptSetsExportViewCommand_CanExecute(obj)); }
    }

    private bool CheckSelOptSetsExportViewCommand_CanExecute(object obj)
    {
        return true;
    }

    private void CheckSelOptSetsExportViewCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckSelOptSetsExportViewCommand_Execute)}");
        // The command parameter must be the clicked ViewModel; the cast throws for anything else.
        CheckSelOptSetsExportView(true, (ViewModel)obj);
    }

    //UncheckSelOptSetsExportView
    public ICommand UncheckSelOptSetsExportViewCommand
    {
        get { return new RelayCommand((obj) => UncheckSelOptSetsExportViewCommand_Execute(obj), (obj) => UncheckSelOptSetsExportViewCommand_CanExecute(obj)); }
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

    //CheckAllOptSetExportViews
    public ICommand CheckAllOptSetExportViewsCommand
    {
        get { return new RelayCommand((obj) => CheckAllOptSetExportViewsCommand_Execute(obj), (obj) => CheckAllOptSetExportViewsCommand_CanExecute(obj)); }
    }

    private bool CheckAllOptSetExportViewsCommand_CanExecute(object obj)
    {
        return true;
    }

    private void CheckAllOptSetExportViewsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(CheckAllOptSetExportViewsCommand_Execute)}");
        // Acts on SelOptSet alone, not on the rows selected in dgOptSets.
        foreach (ViewGroup vg in SelOptSet.ExportViewGroups)
        {
            vg.IsChecked = true;
            vg.CheckAllViews(true);
        }
    }

    //UncheckAllOptSetExportViews
    public ICommand UncheckAllOptSetExportViewsCommand
    {
        get { return new RelayCommand((obj) => UncheckAllOptSetExportViewsCommand_Execute(obj), (obj) => UncheckAllOptSetExportViewsCommand_CanExecute(obj)); }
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
            vg.CheckAllViews(false);
        }
    }

    //ViewGroupClick
    public ICommand ViewGroupClickCommand
    {
        // The parameter is cast to ViewGroup before execution.
        get { return new RelayCommand((obj) => ViewGroupClickCommand_Execute((ViewGroup)obj), (obj) => ViewGroupClickCommand_CanExecute(obj)); }
    }

    private bool ViewGroupClickCommand_CanExecute(object obj)
    {
        return true;
    }

    private void ViewGroupClickCommand_Execute(ViewGroup vg)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(ViewGroupClickCommand_Execute)}");
        vg.CheckAllViews(vg.IsChecked.Value);
    }

    //MultiExportViewClick
    public ICommand MultiExportViewClickCommand
    {
        get { return new RelayCommand((obj) => MultiExportViewClickCommand_Execute(obj), (obj) => MultiExportViewClickCommand_CanExecute(obj)); }
    }

    private bool MultiExportViewClickCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// Copies the clicked item's state into every option set selected in dgOptSets. A ViewGroup
    /// passes its state to its own views and to each same-named group and its views. A ViewModel
    /// passes its state to every view with the same ViewId. A null (mixed) state is copied
    /// unchanged.
    /// </summary>
    private void MultiExportViewClickCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(MultiExportViewClickCommand_Execute)}");
        //check all export views for multiselection
        if (obj is ViewGroup)
        {
            //make all selected
            ViewGroup vOrg = (ViewGroup)obj;
            foreach (ViewModel v in vOrg.Views)
            {
                v.IsChecked = vOrg.IsChecked;
            }

            foreach (OptSetSettings oss in dgOptSets.SelectedItems)
            {
                foreach (ViewGroup vg in oss.ExportViewGroups)
                {
                    if (vg.Name == vOrg.Name)
                    {
                        vg.IsChecked = vOrg.IsChecked;
                        foreach (ViewModel v in vg.Views)
                        {
                            v.IsChecked = vOrg.IsChecked;
                        }
                    }
                }
            }
        }
        else if (obj is ViewModel)
        {
            //check just selection and set state to all export opt set views selected
            ViewModel vOrg = (ViewModel)obj;

            foreach (OptSetSettings oss in dgOptSets.SelectedItems)
            {
                foreach (ViewGroup vg in oss.ExportViewGroups)
                {
                    foreach (ViewModel v in vg.Views)
                    {
                        if (v.ViewId == vOrg.ViewId) v.IsChecked = vOrg.IsChecked;
                    }
                }
            }
        }
    }

    //RemoveMasterSetViewMap
    public ICommand RemoveMasterSetViewMapCommand
    {
        get { return new RelayCommand((obj) => RemoveMasterSetViewMapCommand_Execute((MasterSetViewMap)obj), (obj) => RemoveMasterSetViewMapCommand_CanExecute(obj)); }
    }

    private bool RemoveMasterSetViewMapCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// Removes the clicked map; removing a map not in the list leaves the collection unchanged.
    /// </summary>
    private void RemoveMasterSetViewMapCommand_Execute(MasterSetViewMap msvm)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(RemoveMasterSetViewMapCommand_Execute)}");
        MasterSetViewMaps.Remove(msvm);
    }

    #endregion

    #endregion

    #region Set Settings Tab
    /// <summary>
    /// Rebuilt by RefreshViewSettings with a "none" entry first, followed by every
    /// ExportDWGSettings element in the document.
    /// </summary>
    public ObservableCollection<ExportDwgSetupModel> ExportDwgSetups
    {
        get => (ObservableCollection<ExportDwgSetupModel>)GetValue(ExportDwgSetupsProperty);
        set => SetValue(ExportDwgSetupsProperty, value);
    }

    public static readonly DependencyProperty ExportDwgSetupsProperty =
        DependencyProperty.Register("ExportDwgSetups",
            typeof(ObservableCollection<ExportDwgSetupModel>), typeof(MasterSetSettings));

    public ExportDwgSetupModel SelExportDwgSetup
    {
        get => (ExportDwgSetupModel)GetValue(SelExportDwgSetupProperty);
        set => SetValue(SelExportDwgSetupProperty, value);
    }

    public static readonly DependencyProperty SelExportDwgSetupProperty =
        DependencyProperty.Register("SelExportDwgSetup",
            typeof(ExportDwgSetupModel), typeof(MasterSetSettings));

    #endregion

    #region Master Set Tab
    /// <summary>
    /// Load-time snapshot of the export view groups, replaced on every refresh and never edited by
    /// the handlers.
    /// </summary>
    public ObservableCollection<ViewGroup> OriginalExportViewGroups
    {
        get => (ObservableCollection<ViewGroup>)GetValue(OriginalExportViewGroupsProperty);
        set => SetValue(OriginalExportViewGroupsProperty, value);
    }

    public static readonly DependencyProperty OriginalExportViewGroupsProperty =
        DependencyProperty.Register("OriginalxportViewGroups",
            typeof(ObservableCollection<ViewGroup>), typeof(MasterSetSettings));

    public ObservableCollection<ViewGroup> ExportViewGroups
    {
        get => (ObservableCollection<ViewGroup>)GetValue(ExportViewGroupsProperty);
        set => SetValue(ExportViewGroupsProperty, value);
    }

    public static readonly DependencyProperty ExportViewGroupsProperty =
        DependencyProperty.Register("ExportViewGroups",
            typeof(ObservableCollection<ViewGroup>), typeof(MasterSetSettings));

    /// <summary>
    /// One entry per option set read from the XML, each holding its own filtered copies of the
    /// export view groups.
    /// </summary>
    public ObservableCollection<OptSetSettings> OptionSetSettings
    {
        get => (ObservableCollection<OptSetSettings>)GetValue(OptionSetSettingsProperty);
        set => SetValue(OptionSetSettingsProperty, value);
    }

    public static readonly DependencyProperty OptionSetSettingsProperty =
        DependencyProperty.Register("OptionSetSettings",
            typeof(ObservableCollection<OptSetSettings>), typeof(MasterSetSettings));

    public OptSetSettings SelOptSet
    {
        get => (OptSetSettings)GetValue(SelOptSetProperty);
        set => SetValue(SelOptSetProperty, value);
    }

    public static readonly DependencyProperty SelOptSetProperty =
        DependencyProperty.Register("SelOptSet",
            typeof(OptSetSettings), typeof(MasterSetSettings));

    /// <summary>
    /// Merged state of the selected option sets; a null check value means the sets disagree.
    /// </summary>
    public ObservableCollection<ViewGroup> MultiSelOptSetExportViewGroups
    {
        get => (ObservableCollection<ViewGroup>)GetValue(MultiSelOptSetExportViewGroupsProperty);
        set => SetValue(MultiSelOptSetExportViewGroupsProperty, value);
    }

    public static DependencyProperty MultiSelOptSetExportViewGroupsProperty =
        DependencyProperty.Register("MultiSelOptSetExportViewGroups",
            typeof(ObservableCollection<ViewGroup>), typeof(MasterSetSettings));

    /// <summary>
    /// With fewer than two option sets selected, the merged list is left empty. Otherwise the first
    /// selection's non-empty groups are copied, then each further selection is compared group by
    /// group and view by view at the same index. Example: a view checked in one selected set but
    /// unchecked in another becomes null. Once a value is null, later comparisons skip it, so it
    /// stays null.
    /// </summary>
    private void dgOptSets_SelectedCellsChanged(object sender, SelectedCellsChangedEventArgs e)
    {
        MultiSelOptSetExportViewGroups = new ObservableCollection<ViewGroup>();
        if (dgOptSets.SelectedItems.Count < 2) return;

        OptSetSettings oss = (OptSetSettings)dgOptSets.SelectedItems[0];

        foreach (ViewGroup vgTmp in oss.ExportViewGroups)
        {
            if (vgTmp.Views.Count < 1) continue;

            ViewGroup vg = new ViewGroup(vgTmp.Views[0].View);
            vg.IsChecked = vgTmp.IsChecked;
            foreach (ViewModel vm in vgTmp.Views)
            {
                ViewModel vmNew = new ViewModel(vm.View);
                vmNew.IsChecked = vm.IsChecked;
                vg.Views.Add(vmNew);
            }

            MultiSelOptSetExportViewGroups.Add(vg);
        }

        for (int i = 1; i < dgOptSets.SelectedItems.Count; i++)
        {
            OptSetSettings ossTmp = (OptSetSettings)dgOptSets.SelectedItems[i];
            for (int j = 0; j < ossTmp.ExportViewGroups.Count; j++)
            {
                ViewGroup vgNew = MultiSelOptSetExportViewGroups[j];
                ViewGroup vgTmp = ossTmp.ExportViewGroups[j];
                // The pattern match needs both values to be bool, so a group already set to null
                // is left as is.
                if (vgNew.IsChecked is bool vgNewChecked && vgTmp.IsChecked is bool vgTmpChecked && vgNewChecked != vgTmpChecked) vgNew.IsChecked = null;
                for (int k = 0; k < vgTmp.Views.Count; k++)
                {
                    ViewModel vmNew = vgNew.Views[k];
                    ViewModel vmTmp = vgTmp.Views[k];
                    if (vmNew.IsChecked is bool vmNewChecked && vmTmp.IsChecked is bool vmTmpChecked && vmNewChecked != vmTmpChecked) vmNew.IsChecked = null;
                }
            }
        }
    }

    #endregion
    #region MasterSetViewMap Tab
    public ObservableCollection<MasterSetViewMap> MasterSetViewMaps
    {
        get => (ObservableCollection<MasterSetViewMap>)GetValue(MasterSetViewMapsProperty);
        set => SetValue(MasterSetViewMapsProperty, value);
    }

    public static readonly DependencyProperty MasterSetViewMapsProperty =
        DependencyProperty.Register("MasterSetViewMaps",
            typeof(ObservableCollection<MasterSetViewMap>), typeof(MasterSetSettings));

    /// <summary>
    /// Holds the source and target parameter lists the constructor gathered from the temporary
    /// views.
    /// </summary>
    public MasterSetViewMap MasterSetViewMapTemplate
    {
        get => (MasterSetViewMap)GetValue(MasterSetViewMapTemplateProperty);
        set => SetValue(MasterSetViewMapTemplateProperty, value);
    }

    public static readonly DependencyProperty MasterSetViewMapTemplateProperty =
        DependencyProperty.Register("MasterSetViewMapTemplate",
            typeof(MasterSetViewMap), typeof(MasterSetSettings));

    private void AddMasterSetViewMap_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(AddMasterSetViewMap_Click)}");
        // Each new map is built from the template, so it starts with the sorted parameter lists.
        MasterSetViewMaps.Add(new MasterSetViewMap(MasterSetViewMapTemplate));
    }
    #endregion
    #region OK Settings Tab
    private void Ok_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(Ok_Click)}");
        // Setting DialogResult before Close makes ShowDialog return true; Cancel closes without
        // it, so ShowDialog returns false.
        DialogResult = true;
        Close();
    }

    private void Cancel_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(MasterSetSettings)}.{nameof(Cancel_Click)}");
        Close();
    }

    #endregion
}
