/*
 * Backs a dialog that clones an existing sheet: the constructor copies the given sheet model into
 * a working `Sheet`, gathers its placed views and schedules that carry the view storage schema,
 * and builds the pick lists the grid binds to (candidate views, source view names, option sets and
 * sheet sort values). Grid event handlers copy an edit made on one row to every selected row.
 * `OkCommand_CanExecute` re-validates name, number and replacement choices and writes the reason
 * into `ErrorMessage`. OK or Cancel sets `DialogResult` and closes, and `DataContext` is set to
 * the window only at the end of construction.
 */
using Autodesk.Revit.DB;

using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views;

/// <summary>
///     Interaction logic for CloneSheet.xaml
/// </summary>
public partial class CloneSheet
{
    /// <summary>
    /// Holds the text from the most recent `OkCommand_CanExecute` run, so the message changes
    /// whenever WPF re-queries the command.
    /// </summary>
    public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register(nameof(ErrorMessage), typeof(string), typeof(CloneSheet));

    /// <summary>
    /// The working copy the dialog edits; `OriginalSheet` keeps the model passed in.
    /// </summary>
    public static readonly DependencyProperty SheetProperty =
            DependencyProperty.Register(nameof(Sheet), typeof(ViewSheetModel), typeof(CloneSheet));

    public static readonly DependencyProperty SheetSortsProperty =
            DependencyProperty.Register(nameof(SheetSorts), typeof(ObservableCollection<string>), typeof(CloneSheet));

    public static readonly DependencyProperty SheetSubsortsProperty =
            DependencyProperty.Register(nameof(SheetSubsorts), typeof(ObservableCollection<string>),
                typeof(CloneSheet));

    /// <summary>
    /// Filled with the same `ViewModel` instances as `Sheet.Views`, not copies, so edits made
    /// through either list show in both.
    /// </summary>
    public static readonly DependencyProperty OriginalViewsProperty =
            DependencyProperty.Register(nameof(OriginalViews), typeof(ObservableCollection<ViewModel>),
                typeof(CloneSheet));

    /// <summary>
    /// Distinct source view names sorted by title, with a `"*"` entry inserted at index 0 that
    /// serves as the fallback choice.
    /// </summary>
    public static readonly DependencyProperty SelViewsProperty =
            DependencyProperty.Register(nameof(SelViews), typeof(ObservableCollection<ViewModel>), typeof(CloneSheet));

    public static readonly DependencyProperty OptSetsProperty =
            DependencyProperty.Register(nameof(OptSets), typeof(ObservableCollection<OptSet>), typeof(CloneSheet));

    public static readonly DependencyProperty ViewsProperty =
            DependencyProperty.Register(nameof(Views), typeof(ObservableCollection<ViewModel>), typeof(CloneSheet));

    public string? lspecFile;

    /// <summary>
    /// The constructor sets this to false; in that mode every view left on the sheet must have a
    /// replacement before OK is enabled.
    /// </summary>
    public bool         IsEditMode;
    public ViewSheetModel OriginalSheet;

    public Document doc;

    public string ErrorMessage
    {
        get => Conversions.ToString(GetValue(ErrorMessageProperty));
        set => SetValue(ErrorMessageProperty, value);
    }

    public ViewSheetModel Sheet
    {
        get => (ViewSheetModel)GetValue(SheetProperty);
        set => SetValue(SheetProperty, value);
    }

    public ObservableCollection<string> SheetSorts
    {
        get => (ObservableCollection<string>)GetValue(SheetSortsProperty);
        set => SetValue(SheetSortsProperty, value);
    }

    public ObservableCollection<string> SheetSubsorts
    {
        get => (ObservableCollection<string>)GetValue(SheetSubsortsProperty);
        set => SetValue(SheetSubsortsProperty, value);
    }

    public ObservableCollection<ViewModel> OriginalViews
    {
        get => (ObservableCollection<ViewModel>)GetValue(OriginalViewsProperty);
        set => SetValue(OriginalViewsProperty, value);
    }

    public ObservableCollection<ViewModel> SelViews
    {
        get => (ObservableCollection<ViewModel>)GetValue(SelViewsProperty);
        set => SetValue(SelViewsProperty, value);
    }

    public ObservableCollection<OptSet> OptSets
    {
        get => (ObservableCollection<OptSet>)GetValue(OptSetsProperty);
        set => SetValue(OptSetsProperty, value);
    }

    public ObservableCollection<ViewModel> Views
    {
        get => (ObservableCollection<ViewModel>)GetValue(ViewsProperty);
        set => SetValue(ViewsProperty, value);
    }

    /// <summary>
    /// Releases the self-binding set at the end of the constructor once the window is gone.
    /// </summary>
    private void Window_Closed(object sender, EventArgs e)
    {
        DataContext = null;
    }

    /// <summary>
    /// `IsChecked` marks a row as removed, and `IsNotRemoved` is kept as its inverse; both are
    /// applied to every selected row, not just the clicked one.
    /// </summary>
    private void CbRemove_Checked(object sender, RoutedEventArgs e)
    {
        foreach (ViewModel vm in dgViews.SelectedItems) vm.IsChecked = true;
        foreach (ViewModel vm in dgViews.SelectedItems) vm.IsNotRemoved = false;
    }

    private void CbRemove_Unchecked(object sender, RoutedEventArgs e)
    {
        foreach (ViewModel vm in dgViews.SelectedItems) vm.IsChecked = false;
        foreach (ViewModel vm in dgViews.SelectedItems) vm.IsNotRemoved = true;
    }

    /// <summary>
    /// Applies the source view of the row whose combo changed to each selected row, skipping rows
    /// already marked removed.
    /// </summary>
    private void CbNewSourceView_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        var combo = (ComboBox)sender;

        var vw = (ViewModel)combo.DataContext;

        foreach (ViewModel vm in dgViews.SelectedItems)
            if (vm.IsNotRemoved)
                vm.NewSourceView = vw.NewSourceView;
    }

    /// <summary>
    /// Same multi-row propagation as the source view combo, for the option set.
    /// </summary>
    private void CbNewOptSet_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        var combo = (ComboBox)sender;
        var vw  = (ViewModel)combo.DataContext;

        foreach (ViewModel vm in dgViews.SelectedItems)
            if (vm.IsNotRemoved)
                vm.NewOptSet = vw.NewOptSet;
    }


    /// <summary>
    /// Each read of the property builds a new command wrapping the execute and can-execute methods.
    /// </summary>
    public ICommand OkCommand => new RelayCommand(a0 => OkCommand_Execute(), a0 => OkCommand_CanExecute());

    private bool OkCommand_CanExecute()
    {
        // Stays true until another sheet with the same number turns up, so true means the number
        // is free.
        var isDuplicateSheetNumber = true;
        var collector = new FilteredElementCollector(doc);
        collector.OfClass(typeof(ViewSheet));
        foreach (ViewSheet vs in collector)
        {
            // In edit mode the sheet being edited is skipped so that it doesn't clash with its own
            // number.
            if (IsEditMode)
                if (vs.Id == Sheet.ViewSheet.Id)
                    continue;
            if (vs.SheetNumber == Sheet.Number)
                isDuplicateSheetNumber = false;
        }

        // The checks run in a fixed order, and only the first failure is reported: name, number,
        // uniqueness, missing replacements, duplicate replacements.
        if (string.IsNullOrEmpty(Sheet.Name))
        {
            ErrorMessage = "Please specify Sheet Name.";
            return false;
        }

        if (string.IsNullOrEmpty(Sheet.Number))
        {
            ErrorMessage = "Please specify new Sheet Number.";
            return false;
        }

        if (!isDuplicateSheetNumber)
        {
            ErrorMessage = "Sheet Number must be unique.";
            return false;
        }

        // In clone mode a view not marked removed must name its replacement; one such view with no
        // `NewView` blocks OK.
        if (!IsEditMode)
            foreach (var vm in Sheet.Views)
                if (vm.IsChecked == false && vm.NewView == null)
                {
                    ErrorMessage = "Please specify 'Replace w/View(s)'.";
                    return false;
                }

        // Pairwise scan of kept rows: if rows A and B both have a `NewView` with id 123, the inner
        // loop reaches B while checking A and fails. Removed rows and rows without a choice are
        // ignored.
        foreach (var vm in Sheet.Views)
        {
            if (vm.IsChecked == true || vm.NewView == null)
                continue;
            foreach (var other in Sheet.Views)
            {
                if (other.IsChecked == true || other.NewView == null)
                    continue;
                if (other != vm && other.NewView.Id.Value == vm.NewView.Id.Value)
                {
                    ErrorMessage = "Duplicate 'Replace w/View' selected.";
                    return false;
                }
            }
        }

        // Clears any earlier message once every check passes.
        ErrorMessage = "";
        return true;
    }

    private void OkCommand_Execute()
    {
        Logger.LogDebug($"{nameof(CloneSheet)}.{nameof(OkCommand_Execute)}");
        // Setting `DialogResult` lets the caller of `ShowDialog` tell OK from Cancel.
        DialogResult = true;
        Close();
    }

    /// <summary>
    /// Always enabled; closes with a false result.
    /// </summary>
    public ICommand CancelCommand => new RelayCommand(a0 => CancelCommand_Execute(), a0 => CancelCommand_CanExecute());

    private bool CancelCommand_CanExecute()
    {
        return true;
    }

    private void CancelCommand_Execute()
    {
        Logger.LogDebug($"{nameof(CloneSheet)}.{nameof(CancelCommand_Execute)}");
        DialogResult = false;
        Close();
    }


    /// <summary>
    /// Runs in order: copy the sheet fields, load its views and schedules, build the view and
    /// option-set pick lists, collect sort values, then bind. `DataContext` is assigned last.
    /// </summary>
    public CloneSheet(Document _doc, ViewSheetModel _vsm, ObservableCollection<OptSet> _optsets)
    {
        IsEditMode = false;
        InitializeComponent();

        doc = _doc;

        #region Retrieve Existing Sheet

        OriginalSheet = _vsm;

        OptSets = _optsets;

        Sheet = new ViewSheetModel(OriginalSheet.ViewSheet);

        // `"???"` marks an unknown value; in that case the copy keeps whatever its own constructor
        // set.
        if (OriginalSheet.SheetSort != "???")
            Sheet.SheetSort = OriginalSheet.SheetSort;

        if (OriginalSheet.SheetSubsort != "???")
            Sheet.SheetSubsort = OriginalSheet.SheetSubsort;

        Sheet.Number = OriginalSheet.Number;
        Sheet.Name = OriginalSheet.Name;
        Sheet.SheetSubsortGroup = OriginalSheet.SheetSubsortGroup;

        // Get Views

        var views = OriginalSheet.ViewSheet.GetAllPlacedViews();

        // Placed views are kept only if they carry the view schema, current or old; views without
        // it are skipped entirely.
        foreach (var pid in views)
        {
            var          view     = doc.GetElement(pid);
            var          schema   = ElementDaoFactory.Create(view);
            var          viewData = schema.GetEntity(SchemaProvider.MasterSetViewSchema());
            IEntityDao? elemData = null;
            // Falls back to the older view schema, so views tagged under either one are accepted.
            if (!viewData.IsValid())
            {
                var schemaOld = SchemaProvider.MasterSetViewSchema_Old();
                viewData = schema.GetEntity(schemaOld);
            }

            // `elemData` stays null unless the view schema was found, and the short-circuiting
            // `&&` in both branches below keeps it from being dereferenced in that case.
            if (viewData.IsValid())
                elemData = schema.GetEntity(SchemaProvider.MasterSetDataSchema());


            if (viewData.IsValid() && elemData.IsValid())
            {
                var v = new ViewModel((View)view)
                {
                    ParentSheet    = Sheet.ViewSheet,
                    NewSourceView  = null,
                    NewOptSet      = null
                };
                // A failed read is logged, and the view is still added, leaving the two fields
                // unset.
                try
                {
                    v.OptSetCode     = elemData.Get<string>("OptionSetCode");
                    v.SourceViewName = elemData.Get<string>("SourceViewName");
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }

                Sheet.Views.Add(v);
            }
            else if (viewData.IsValid() && !elemData.IsValid())
            {
                var v = new ViewModel((View)view)
                {
                    ParentSheet    = Sheet.ViewSheet,
                    NewSourceView  = null,
                    NewOptSet      = null
                };
                // Views with the view schema but no data entry get `"???"` placeholders, so they
                // sort and display as unknown.
                v.OptSetCode     = "???";
                v.SourceViewName = "???";
                Sheet.Views.Add(v);
            }
        }

        // Schedules aren't returned by `GetAllPlacedViews`, so their sheet instances are collected
        // from the sheet and resolved through `ScheduleId`, then filtered by the same schema
        // rules.
        var collector2 = new FilteredElementCollector(doc, OriginalSheet.ViewSheet.Id);
        collector2.OfClass(typeof(ScheduleSheetInstance));
        foreach (ScheduleSheetInstance pid in collector2)
        {
            var          view     = doc.GetElement(pid.ScheduleId);
            var          schema   = ElementDaoFactory.Create(view);
            var          viewData = schema.GetEntity(SchemaProvider.MasterSetViewSchema());
            IEntityDao? elemData = null;
            if (!viewData.IsValid())
            {
                var schemaOld = SchemaProvider.MasterSetViewSchema_Old();
                viewData = schema.GetEntity(schemaOld);
            }

            if (viewData.IsValid())
                elemData = schema.GetEntity(SchemaProvider.MasterSetDataSchema());


            if (viewData.IsValid() && elemData.IsValid())
            {
                var v = new ViewModel((View)view)
                {
                    ParentSheet    = Sheet.ViewSheet,
                    NewSourceView  = null,
                    NewOptSet      = null
                };
                try
                {
                    v.OptSetCode     = elemData.Get<string>("OptionSetCode");
                    v.SourceViewName = elemData.Get<string>("SourceViewName");
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }

                Sheet.Views.Add(v);
            }
            else if (viewData.IsValid() && !elemData.IsValid())
            {
                var v = new ViewModel((View)view)
                {
                    ParentSheet    = Sheet.ViewSheet,
                    NewSourceView  = null,
                    NewOptSet      = null
                };
                v.OptSetCode     = "???";
                v.SourceViewName = "???";
                Sheet.Views.Add(v);
            }
        }

        // Replaces the collection with one sorted by option set code, then source view name.
        Sheet.Views = new ObservableCollection<ViewModel>(Sheet.Views.OrderBy(vmTmp => vmTmp.OptSetCode)
                                                               .ThenBy(vmTmp => vmTmp.SourceViewName).ToList());

        #region Views

        // Candidate replacements are plans, schedules and sections, matched through an OR of class
        // filters.
        var filter = new List<ElementFilter>();
        filter.Add(new ElementClassFilter(typeof(ViewPlan)));
        filter.Add(new ElementClassFilter(typeof(ViewSchedule)));
        filter.Add(new ElementClassFilter(typeof(ViewSection)));

        var collector = new FilteredElementCollector(doc);
        collector.WherePasses(new LogicalOrFilter(filter));

        var filteredViews = new ObservableCollection<View>();
        var fullViews     = new ObservableCollection<ViewModel>();
        foreach (var o in collector)
        {
            var view = (View)o;
            // Templates are excluded from both the candidate list and the source name list.
            if (view.IsTemplate)
                continue;
            var p = view.get_Parameter(BuiltInParameter.VIEWER_SHEET_NUMBER);
            var schema = ElementDaoFactory.Create(view);

            var viewData = schema.GetEntity(SchemaProvider.MasterSetViewSchema());
            if (!viewData.IsValid())
            {
                var schemaOld = SchemaProvider.MasterSetViewSchema_Old();
                viewData = schema.GetEntity(schemaOld);
            }

            // A view counts as available only when it has no sheet number value, so it isn't
            // placed yet, and it carries the view schema.
            if ((p == null || !p.HasValue) && viewData.IsValid())
                filteredViews.Add(view);
            // Every non-template view with a data entry adds its source view name to the pick list
            // whether or not it is placed.
            var elemData = schema.GetEntity(SchemaProvider.MasterSetDataSchema());
            if (elemData.IsValid())
            {
                var st = elemData.Get<string>("SourceViewName");
                // Names are compared after lowercasing, so "Level 1" and "LEVEL 1" give one entry,
                // keeping the first spelling met.
                var fvs = fullViews.Where(vmTmp => string.CompareOrdinal(vmTmp.ViewTitle.ToLower(), st.ToLower()) == 0);
                if (fvs.Count() < 1)
                {
                    var fv = new ViewModel();
                    fv.ViewTitle = st;
                    fullViews.Add(fv);
                }
            }
        }

        // Every row is given the same collection instance, not its own copy.
        foreach (var vmTmp in Sheet.Views)
            vmTmp.FullAvailableViewList = filteredViews;

        var fullViews2 = new ObservableCollection<ViewModel>(fullViews.OrderBy(vm => vm.ViewTitle));
        SelViews = fullViews2;

        // Adds a `"*"` option set at the front only if no set with that code exists.
        var flag = true;
        foreach (var os in OptSets)
            if (os.Code == "*")
                flag = false;

        if (flag)
        {
            var os = new OptSet();
            os.Code = "*";
            // `OptSets` is the collection passed in, so the inserted entry also appears in the
            // caller's collection.
            OptSets.Insert(0, os);
        }

        var vm3 = new ViewModel();
        vm3.ViewTitle = "*";
        SelViews.Insert(0, vm3);
        OriginalViews = new ObservableCollection<ViewModel>();
        foreach (var vmTmp in Sheet.Views)
        {
            // Each row starts on the first option set, which is `"*"` only when it was inserted
            // above or already first.
            vmTmp.NewOptSet     = OptSets[0];
            // Matches the row's stored source view name case-insensitively against the pick list.
            var newVe = SelViews.Where(vmTmp2 => string.CompareOrdinal(vmTmp2.ViewTitle.ToLower(), vmTmp.SourceViewName.ToLower()) == 0);
            if (newVe.Count() > 0)
                vmTmp.NewSourceView = newVe.ElementAtOrDefault(0);
            else
            {
                // With no match, including `"???"` placeholders, the row falls back to the `"*"`
                // entry at index 0.
                vmTmp.NewSourceView = SelViews[0];
            }
        }

        foreach (var vmTmp in Sheet.Views)
            OriginalViews.Add(vmTmp);

        #endregion

        #endregion


        #region Sheet Data

        // Collects every distinct non-empty "Sheet Sort" and "Sheet Subsort" value used on any
        // sheet in the document as pick-list choices.
        var sortings    = new List<string>();
        var subsortings = new List<string>();
        var collector3 = new FilteredElementCollector(doc);
        collector3.OfClass(typeof(ViewSheet)).WhereElementIsNotElementType();
        foreach (ViewSheet view in collector3)
        {
            if (view.IsTemplate)
                continue;
            try
            {
                // Only the first parameter with this name is read if several exist.
                var paramSort = view.GetParameters("Sheet Sort");
                if (paramSort.Count > 0)
                {
                    var param = paramSort[0];
                    if (!string.IsNullOrEmpty(param.AsString()))
                    {
                        // Duplicates are found by exact ordinal comparison, so values differing
                        // only in case stay separate, unlike the view names above.
                        var existItems = sortings.Where(val => string.CompareOrdinal(val, param.AsString()) == 0);
                        if (existItems.Count() < 1)
                            sortings.Add(param.AsString());
                    }
                }

                var paramSubsort = view.GetParameters("Sheet Subsort");
                if (paramSubsort.Count > 0)
                {
                    var param = paramSubsort[0];
                    if (!string.IsNullOrEmpty(param.AsString()))
                    {
                        var existItems = subsortings.Where(val => string.CompareOrdinal(val, param.AsString()) == 0);
                        if (existItems.Count() < 1)
                            subsortings.Add(param.AsString());
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure on one sheet is logged, and the scan goes on with the next sheet.
                Logger.LogWarning(ex);
            }
        }

        // Both lists are sorted with the default string comparer before being exposed.
        SheetSorts    = new ObservableCollection<string>(sortings.OrderBy(val => val));
        SheetSubsorts = new ObservableCollection<string>(subsortings.OrderBy(val => val));

        #endregion

        // Binding to the window only now means the bindings first see fully populated properties.
        DataContext = this;
    }
}
