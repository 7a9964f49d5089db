/*
 * Gathers and checks the input for a dialog that sets up a copy of a Revit sheet, or edits one
 * when IsEditMode is set. The constructor copies the given sheet model and lists the views and
 * schedules on the original sheet that carry the master-set view schema. It also collects
 * candidate replacement views, distinct source-view names and existing sheet sort and subsort
 * values from the document. All of these are exposed as dependency properties and bound by setting
 * DataContext to the window. Grid handlers copy a change made on one row to every selected row,
 * and OkCommand validates the input, writes ErrorMessage and closes with a DialogResult.
 */
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Logging;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

using Autodesk.Revit.DB;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ComboBox = System.Windows.Controls.ComboBox;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for CloneSheet.xaml
    /// </summary>
    public partial class CloneSheet
    {
        public string lspecFile;
        /// <summary>
        /// When true, OkCommand_CanExecute leaves the sheet being edited out of the number
        /// uniqueness check and drops the rule that every kept row needs a replacement view.
        /// </summary>
        public bool IsEditMode = false;

        /// <summary>
        /// Bound text written by OkCommand_CanExecute; it is set to an empty string when every
        /// check passes.
        /// </summary>
        public readonly static DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(CloneSheet));
        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        /// <summary>
        /// Model passed to the constructor and only read there, while Sheet holds the editable
        /// copy.
        /// </summary>
        public GarbeRen.Revit.Models.ViewSheetModel OriginalSheet = null;

        /// <summary>
        /// Editable model the dialog binds to; it is built from OriginalSheet.ViewSheet, so
        /// Sheet.ViewSheet still refers to the original Revit sheet element.
        /// </summary>
        public static readonly DependencyProperty SheetProperty = 
            DependencyProperty.Register("Sheet", typeof(GarbeRen.Revit.Models.ViewSheetModel), typeof(CloneSheet));
        public GarbeRen.Revit.Models.ViewSheetModel Sheet
        {
            get { return (GarbeRen.Revit.Models.ViewSheetModel)GetValue(SheetProperty); }
            set { SetValue(SheetProperty, value); }
        }
        
        /// <summary>
        /// Distinct non-empty 'Sheet Sort' values found across the document's sheets, sorted,
        /// offered as choices.
        /// </summary>
        public static readonly DependencyProperty SheetSortsProperty = 
            DependencyProperty.Register("SheetSorts", typeof(System.Collections.ObjectModel.ObservableCollection<string>), typeof(CloneSheet));
        public System.Collections.ObjectModel.ObservableCollection<string> SheetSorts
        {
            get { return (System.Collections.ObjectModel.ObservableCollection<string>)GetValue(SheetSortsProperty); }
            set { SetValue(SheetSortsProperty, value); }
        }

        /// <summary>
        /// Distinct non-empty 'Sheet Subsort' values found across the document's sheets, sorted.
        /// </summary>
        public static readonly DependencyProperty SheetSubsortsProperty =
            DependencyProperty.Register("SheetSubsorts", typeof(System.Collections.ObjectModel.ObservableCollection<string>), typeof(CloneSheet));
        public System.Collections.ObjectModel.ObservableCollection<string> SheetSubsorts
        {
            get { return (System.Collections.ObjectModel.ObservableCollection<string>)GetValue(SheetSubsortsProperty); }
            set { SetValue(SheetSubsortsProperty, value); }
        }

        /// <summary>
        /// Holds the same ViewModel objects as Sheet.Views, not copies, so an edit to a row shows
        /// in both lists.
        /// </summary>
        public static readonly DependencyProperty OriginalViewsProperty = 
            DependencyProperty.Register("OriginalViews", typeof(System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel>), typeof(CloneSheet));
        public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel> OriginalViews
        {
            get { return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel>)GetValue(OriginalViewsProperty); }
            set { SetValue(OriginalViewsProperty, value); }
        }

        /// <summary>
        /// Distinct source-view names read from master-set data, sorted by title, with a '*' entry
        /// at index 0 as the fallback choice.
        /// </summary>
        public static readonly DependencyProperty SelViewsProperty =
            DependencyProperty.Register("SelViews", typeof(System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel>), typeof(CloneSheet));
        public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel> SelViews
        {
            get { return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel>)GetValue(SelViewsProperty); }
            set { SetValue(SelViewsProperty, value); }
        }

        /// <summary>
        /// The caller's collection; the constructor may insert a '*' entry at index 0 into this
        /// same instance, so the caller sees that change.
        /// </summary>
        public static readonly DependencyProperty OptSetsProperty =
            DependencyProperty.Register("OptSets", typeof(System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptSet>), typeof(CloneSheet));
        public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptSet> OptSets
        {
            get { return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptSet>)GetValue(OptSetsProperty); }
            set { SetValue(OptSetsProperty, value); }
        }

        public static readonly DependencyProperty ViewsProperty = DependencyProperty.Register("Views", typeof(System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel>), typeof(CloneSheet));
        public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel> Views
        {
            get { return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel>)GetValue(ViewsProperty); }
            set { SetValue(ViewsProperty, value); }
        }
        
        public Document doc;

        /// <summary>
        /// Order matters: Sheet.Views is filled and sorted before rows receive
        /// FullAvailableViewList, NewOptSet and NewSourceView, and the '*' entries must be at index
        /// 0 of OptSets and SelViews before rows default to index 0.
        /// </summary>
        public CloneSheet(Document _doc, GarbeRen.Revit.Models.ViewSheetModel _vsm, System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptSet> _optsets)
        {
            InitializeComponent();
            
            doc = _doc;

            OriginalSheet = _vsm;
            OptSets = _optsets;

            //Copy freshly
            Sheet = new GarbeRen.Revit.Models.ViewSheetModel(OriginalSheet.ViewSheet);
            // A '???' value is not copied, so the new model keeps whatever value its own
            // constructor gives.
            if (OriginalSheet.SheetSort != "???")
                Sheet.SheetSort = OriginalSheet.SheetSort;
            if (OriginalSheet.SheetSubsort != "???")
                Sheet.SheetSubsort = OriginalSheet.SheetSubsort;
            Sheet.Number = OriginalSheet.Number;
            Sheet.Name = OriginalSheet.Name;
            Sheet.SheetSubsortGroup = OriginalSheet.SheetSubsortGroup;

            //Collect Views
            ISet<ElementId> origSetIds = OriginalSheet.ViewSheet.GetAllPlacedViews();
            // A placed view is listed only when it has the master-set view entity; with the data
            // entity too it takes its option-set code and source name from that entity, with the
            // view entity alone both become '???', and otherwise it is skipped.
            foreach (ElementId eid in origSetIds)
            {
                Element el = doc.GetElement(eid);

                var baseEntity = ElementDaoFactory.Create(el);
                var viewSetEntity = baseEntity.GetEntity(SchemaProvider.MasterSetViewSchema());
                // Falls back to the old schema version so views carrying only that version are
                // still recognised.
                if (!viewSetEntity.IsValid())
                {
                    SchemaDto oldSchema = SchemaProvider.MasterSetViewSchema_Old();
                    viewSetEntity = baseEntity.GetEntity(oldSchema);
                }
                var dataEntity = baseEntity.GetEntity(SchemaProvider.MasterSetDataSchema());
                if (viewSetEntity.IsValid() && dataEntity.IsValid())
                {
                    var vm = new ViewModel((View)el) { ParentSheet = Sheet.ViewSheet, NewSourceView = null, NewOptSet = null };
                    // A failed read is logged as a warning and the row is still added, with any
                    // field that could not be read left unset.
                    try
                    {
                        vm.OptSetCode = dataEntity.Get<string>("OptionSetCode");
                        vm.SourceViewName = dataEntity.Get<string>("SourceViewName");
                    }
                    catch (Exception e)
                    {
                        Logger.LogWarning(e);
                    }

                    Sheet.Views.Add(vm);
                }
                else if (viewSetEntity.IsValid() && !dataEntity.IsValid())
                {
                    var vm = new ViewModel((View)el) { ParentSheet = Sheet.ViewSheet, NewSourceView = null, NewOptSet = null };
                    vm.OptSetCode = "???";
                    vm.SourceViewName = "???";

                    Sheet.Views.Add(vm);
                }
            }

            // Schedules are found through the ScheduleSheetInstance elements in the sheet's view,
            // each resolved to its schedule by ScheduleId; the same schema rules as above then
            // decide whether a row is added.
            FilteredElementCollector allSchedSheetInstColl = new FilteredElementCollector(doc, OriginalSheet.ViewSheet.Id);
            allSchedSheetInstColl.OfClass(typeof(ScheduleSheetInstance));

            foreach (ScheduleSheetInstance ssi in allSchedSheetInstColl)
            {
                Element el = doc.GetElement(ssi.ScheduleId);

                var baseEntity = ElementDaoFactory.Create(el);
                var viewSetEntity = baseEntity.GetEntity(SchemaProvider.MasterSetViewSchema());
                if (!viewSetEntity.IsValid())
                {
                    SchemaDto oldSchema = SchemaProvider.MasterSetViewSchema_Old();
                    viewSetEntity = baseEntity.GetEntity(oldSchema);
                }
                var dataEntity = baseEntity.GetEntity(SchemaProvider.MasterSetDataSchema());
                if (viewSetEntity.IsValid() && dataEntity.IsValid())
                {
                    var vm =  new ViewModel((View)el) { ParentSheet = Sheet.ViewSheet, NewSourceView = null, NewOptSet = null};
                    try
                    {
                        vm.OptSetCode = dataEntity.Get<string>("OptionSetCode");
                        vm.SourceViewName = dataEntity.Get<string>("SourceViewName");
                    }
                    catch (Exception e)
                    {
                        Logger.LogWarning(e);
                    }

                    Sheet.Views.Add(vm);
                }
                else if(viewSetEntity.IsValid() && !dataEntity.IsValid())
                {
                    var vm = new ViewModel((View)el) { ParentSheet = Sheet.ViewSheet, NewSourceView = null, NewOptSet = null };
                    vm.OptSetCode = "???";
                    vm.SourceViewName = "???";

                    Sheet.Views.Add(vm);
                }
            }

            // Rows are ordered by option-set code, then by source name; codes 'B','A','A' with
            // names 'x','z','y' end up as A/y, A/z, B/x.
            Sheet.Views = new System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel>(Sheet.Views.OrderBy(vmTmp => vmTmp.OptSetCode).ThenBy(vmTmp => vmTmp.SourceViewName).ToList());

            // Process Assignable Source Views
            List<ElementFilter> filters = new List<ElementFilter>();
            filters.Add(new ElementClassFilter(typeof(ViewPlan)));
            filters.Add(new ElementClassFilter(typeof(ViewSchedule)));
            filters.Add(new ElementClassFilter(typeof(ViewSection)));
            LogicalOrFilter orFilter = new LogicalOrFilter(filters);
            FilteredElementCollector viewCollector = new FilteredElementCollector(doc);
            viewCollector.WherePasses(orFilter);
            ObservableCollection<View> availableAssignableViews = new ObservableCollection<View>();
            var filteredAvailableSourceViews = new ObservableCollection<ViewModel>();
            // Template views are skipped. A view becomes assignable only when it has no sheet
            // number, meaning it is not placed, and it carries a master-set view entity. Any view
            // with a data entity contributes its SourceViewName to the source list.
            foreach (View v in viewCollector)
            {
                if (v.IsTemplate)
                    continue;
                // VIEWER_SHEET_NUMBER is read for every plan, section and schedule, and
                // a missing parameter counts as no value.
                Parameter param = v.get_Parameter(BuiltInParameter.VIEWER_SHEET_NUMBER);
                
                var baseEntity = ElementDaoFactory.Create(v);
                var viewSetEntity = baseEntity.GetEntity(SchemaProvider.MasterSetViewSchema());
                if (!viewSetEntity.IsValid())
                {
                    SchemaDto oldSchema = SchemaProvider.MasterSetViewSchema_Old();
                    viewSetEntity = baseEntity.GetEntity(oldSchema);
                }
                if((param == null || !param.HasValue) && viewSetEntity.IsValid())
                    availableAssignableViews.Add(v);

                // Get Source Views List
                var dataEntity = baseEntity.GetEntity(SchemaProvider.MasterSetDataSchema());
                if (dataEntity.IsValid())
                {
                    string viewTitle = dataEntity.Get<string>("SourceViewName");
                    // The duplicate check ignores case, so 'Level 1' and 'LEVEL 1' give one entry
                    // that keeps the first spelling met.
                    var found = filteredAvailableSourceViews.Where(vmTmp => vmTmp.ViewTitle.ToLower() == viewTitle.ToLower());
                    if(found.Count() < 1)
                    {
                        var vmTmp = new ViewModel();
                        vmTmp.ViewTitle = viewTitle;
                        filteredAvailableSourceViews.Add(vmTmp);
                    }
                }
            }
            // Every row gets the same availableAssignableViews instance rather than its own list.
            foreach(var view in Sheet.Views)
            {
                view.FullAvailableViewList = availableAssignableViews;
            }
            SelViews = new ObservableCollection<GarbeRen.Revit.Models.ViewModel>(filteredAvailableSourceViews.OrderBy(vm => vm.ViewTitle));

            // '*' is added only when no set already has that code, so this constructor never puts
            // a second '*' set into the collection.
            bool canAdd = true;
            foreach(var optSet in OptSets)
            {
                if (optSet.Code == "*")
                    canAdd = false;
            }
            if (canAdd)
            {
                // Add blank OptSet
                var newOptSet = new GarbeRen.Common.Models.OptSet();
                newOptSet.Code = "*";
                OptSets.Insert(0, newOptSet);
            }

            var star = new GarbeRen.Revit.Models.ViewModel();
            star.ViewTitle = "*";
            // SelViews was newly built above, so unlike OptSets its '*' entry is always inserted.
            SelViews.Insert(0, star);

            // Copy List
            OriginalViews = new System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.ViewModel>();
            // Each row starts with OptSets[0], which is the inserted '*' set, or whatever set is
            // first if a '*' set already existed. The source view defaults to the first SelViews
            // entry whose title matches SourceViewName ignoring case, otherwise to '*'. A '???'
            // name therefore matches only a source titled '???'.
            foreach(var view in Sheet.Views)
            {
                view.NewOptSet = OptSets[0];
                var possibleInstances = SelViews.Where(vmTmp => vmTmp.ViewTitle.ToLower() == view.SourceViewName.ToLower());
                if(possibleInstances.Count() > 0)
                    view.NewSourceView = possibleInstances.ElementAtOrDefault(0);
                else
                {
                    view.NewSourceView = SelViews[0];
                }
            }
            foreach (var view in Sheet.Views)
                OriginalViews.Add(view);

            // Collect Sheet Sorts and Subsorts
            List<string> sheetSorts = new List<string>();
            List<string> sheetSubsorts = new List<string>();

            // Only the first parameter named 'Sheet Sort' or 'Sheet Subsort' on each sheet is
            // read. Null or empty values are skipped, and duplicates are dropped by exact,
            // case-sensitive comparison. An exception on one sheet is logged and the loop goes on
            // to the next sheet.
            FilteredElementCollector sheetCollector = new FilteredElementCollector(doc);
            sheetCollector.OfClass(typeof(ViewSheet)).WhereElementIsNotElementType();
            foreach (ViewSheet viewSheet in sheetCollector)
            {
                if (viewSheet.IsTemplate)
                    continue;
                try
                {
                    var xs = viewSheet.GetParameters("Sheet Sort");
                    if (xs.Count > 0)
                    {
                        var param = xs[0];
                        if (!string.IsNullOrEmpty(param.AsString()))
                        {
                            var filtered = sheetSorts.Where(val => val == param.AsString());
                            if (filtered.Count() < 1)
                                sheetSorts.Add(param.AsString());
                        }
                    }

                    var ys = viewSheet.GetParameters("Sheet Subsort");
                    if (ys.Count > 0)
                    {
                        var param2 = ys[0];
                        if (!string.IsNullOrEmpty(param2.AsString()))
                        {
                            var filtered2 = sheetSubsorts.Where(val => val == param2.AsString());
                            if (filtered2.Count() < 1)
                                sheetSubsorts.Add(param2.AsString());
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
            SheetSorts = new ObservableCollection<string>(sheetSorts.OrderBy(val => val).ToList());
            SheetSubsorts = new ObservableCollection<string>(sheetSubsorts.OrderBy(val => val).ToList());

            // Making the window its own DataContext is what lets the XAML bind to the dependency
            // properties above.
            DataContext = this;
        }

        #region Events
        private void Window_Closed(object sender, EventArgs e)
        {
            // Clearing DataContext on close detaches the bindings from this window's properties
            // and collections.
            DataContext = null;
        }
        #endregion

        /// <summary>
        /// Applies the remove tick to every selected grid row, not only the clicked one, keeping
        /// IsNotRemoved the inverse of IsChecked.
        /// </summary>
        private void CbRemove_Checked(object sender, RoutedEventArgs e)
        {
            foreach(ViewModel selItem in dgViews.SelectedItems)
            {
                selItem.IsChecked = true;
                selItem.IsNotRemoved = false;
            }
        }
        private void CbRemove_Unchecked(object sender, RoutedEventArgs e)
        {
            foreach (ViewModel selItem in dgViews.SelectedItems)
            {
                selItem.IsChecked = false;
                selItem.IsNotRemoved = true;
            }
        }

        /// <summary>
        /// Copies the source-view choice of the row whose combo changed onto each selected row;
        /// rows ticked for removal keep their own value, and an unselected changed row affects only
        /// the selected ones.
        /// </summary>
        private void CbNewSourceView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox cb = (ComboBox)sender;
            ViewModel item = (ViewModel)cb.DataContext;
            foreach (ViewModel selItem in dgViews.SelectedItems)
            {
                if (!selItem.IsNotRemoved)
                    continue;

                selItem.NewSourceView = item.NewSourceView;
            }
        }

        /// <summary>
        /// Same pattern as the source-view handler: the changed row's option set is copied to each
        /// selected row that is not marked removed.
        /// </summary>
        private void CbNewOptSet_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox cb = (ComboBox)sender;
            ViewModel item = (ViewModel)cb.DataContext;
            foreach (ViewModel selItem in dgViews.SelectedItems)
            {
                if (!selItem.IsNotRemoved)
                    continue;

                selItem.NewOptSet = item.NewOptSet;
            }
        }

        /// <summary>
        /// Each read of this property creates a new RelayCommand wrapping the execute and
        /// can-execute methods.
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                return new RelayCommand(a => OkCommand_Execute(), p => OkCommand_CanExecute());
            }
        }
        /// <summary>
        /// Checks run in a fixed order and the first failure sets ErrorMessage and returns false.
        /// The order is: empty name, empty number, number already used by another sheet, then
        /// outside edit mode a kept row with no NewView, then two kept rows sharing one NewView.
        /// Each evaluation scans every sheet in the document.
        /// </summary>
        private bool OkCommand_CanExecute()
        {
            bool isUnique = true;
            FilteredElementCollector viewSheetCollector = new FilteredElementCollector(doc);
            viewSheetCollector.OfClass(typeof(ViewSheet));
            foreach(ViewSheet v in viewSheetCollector)
            {
                if (IsEditMode)
                {
                    if(v.Id == Sheet.ViewSheet.Id)
                    {
                        continue;
                    }
                }

                // With textCompare false, CompareString compares binary, so 'A-101' and 'a-101'
                // count as different, while VB rules treat null and empty as equal.
                if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(v.SheetNumber, Sheet.Number, false) == 0)
                    isUnique = false;
            }

            if (Sheet.Name == null || String.IsNullOrEmpty(Sheet.Name))
            {
                ErrorMessage = "Please specify Sheet Name.";
                return false;
            }
            else if (Sheet.Number == null || String.IsNullOrEmpty(Sheet.Number))
            {
                ErrorMessage = "Please specify new Sheet Number.";
                return false;
            }
            else if (!isUnique)
            {
                ErrorMessage = "Sheet Number must be unique.";
                return false;
            }

            if (!IsEditMode)
            {
                foreach (var view in Sheet.Views)
                {
                    // Rows ticked for removal need no replacement view.
                    if (view.IsChecked == false)
                        if (view.NewView == null)
                        {
                            ErrorMessage = "Please specify 'Replace w/View(s)'.";
                            return false;
                        }
                }
            }

            // Pairwise check over kept rows that have a NewView: if rows A and B both point to the
            // view with id 123, validation fails, while comparing a row with itself is ruled out
            // by the v2 != view test.
            foreach (var view in Sheet.Views)
            {
                if (view.IsChecked == true || view.NewView == null)
                    continue;

                foreach (var v2 in Sheet.Views)
                {
                    if (v2.IsChecked == true || v2.NewView == null)
                        continue;

                    if (v2 != view && v2.NewView.Id.Value == view.NewView.Id.Value)
                    {
                        ErrorMessage = "Duplicate 'Replace w/View' selected.";
                        return false;
                    }
                }
            }

            // Clearing the message on success removes an earlier error from the bound display.
            ErrorMessage = "";
            return true;
        }
        private void OkCommand_Execute()
        {
            Logger.LogDebug($"{nameof(CloneSheet)}.{nameof(OkCommand_Execute)}", null);
            // DialogResult true tells the ShowDialog caller that the input was accepted.
            DialogResult = true;
            Close();
        }

        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(a => CancelCommand_Execute(), p => CancelCommand_CanExecute());
            }
        }
        /// <summary>
        /// Cancel is always available, even while validation is failing.
        /// </summary>
        private bool CancelCommand_CanExecute()
        {
            return true;
        }
        private void CancelCommand_Execute()
        {
            Logger.LogDebug($"{nameof(CloneSheet)}.{nameof(CancelCommand_Execute)}", null);
            // DialogResult false tells the caller the dialog was dismissed without accepting.
            DialogResult = false;
            Close();
        }
    }
}
