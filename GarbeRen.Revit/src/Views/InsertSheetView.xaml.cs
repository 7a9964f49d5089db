/*
 * Code-behind for a WPF dialog that lets the user pick views to insert, with the window as its own
 * DataContext so XAML binds straight to the dependency properties and commands below. Filters on
 * the option sets, on the source view groups and views, and on placed views all end in
 * UpdateFilteredViews. That method rebuilds SolvedOptionSetsFiltered from SolvedOptionSets as a
 * fresh tree of copied objects. The solved-tree handlers and commands then toggle check and expand
 * state on that filtered tree only. OK is allowed only while some view in it is checked, and the
 * outcome is reported through DialogResult.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Common.Helpers;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    public partial class InsertSheetView
    {
        #region Fields

        #region DependencyProperties

        /// <summary>
        /// Every property here is registered without metadata, so collections default to null and
        /// flags to false until the constructor or a caller sets them.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(
            nameof(ErrorMessage), typeof(string), typeof(InsertSheetView));

        public static readonly DependencyProperty ViewportTypesProperty = DependencyProperty.Register(
            nameof(ViewportTypes), typeof(ObservableCollection<ElementType>), typeof(InsertSheetView));

        public static readonly DependencyProperty SelViewportTypeProperty = DependencyProperty.Register(
            nameof(SelViewportType), typeof(ElementType), typeof(InsertSheetView));

        public static readonly DependencyProperty OptionSetsProperty = DependencyProperty.Register(
            nameof(OptionSets), typeof(ObservableCollection<OptSet>), typeof(InsertSheetView));

        public static readonly DependencyProperty SolvedOptionSetsProperty = DependencyProperty.Register(
            nameof(SolvedOptionSets), typeof(ObservableCollection<SolvedOptionSet>), typeof(InsertSheetView));

        /// <summary>
        /// Holds the tree the solved-set handlers and commands work on; UpdateFilteredViews
        /// replaces it with a new collection instead of editing it in place.
        /// </summary>
        public static readonly DependencyProperty SolvedOptionSetsFilteredProperty = DependencyProperty.Register(
            nameof(SolvedOptionSetsFiltered), typeof(ObservableCollection<SolvedOptionSet>), typeof(InsertSheetView));

        public static readonly DependencyProperty SourceViewGroupsProperty = DependencyProperty.Register(
            nameof(SourceViewGroups), typeof(ObservableCollection<ViewGroup>), typeof(InsertSheetView));

        /// <summary>
        /// Summary flag for the option set list, kept in step by the option set handlers: true only
        /// while every option set is selected.
        /// </summary>
        public static readonly DependencyProperty ShowAllOptSetsProperty = DependencyProperty.Register(
            nameof(ShowAllOptSets), typeof(bool), typeof(InsertSheetView));

        /// <summary>
        /// Summary flag for the source view list: true only while every group and every view in it
        /// is checked.
        /// </summary>
        public static readonly DependencyProperty ShowAllSourceViewsProperty = DependencyProperty.Register(
            nameof(ShowAllSourceViews), typeof(bool), typeof(InsertSheetView));

        /// <summary>
        /// When false, UpdateFilteredViews leaves out solved views whose IsEnabled is false.
        /// </summary>
        public static readonly DependencyProperty ShowPlacedViewsProperty = DependencyProperty.Register(
            nameof(ShowPlacedViews), typeof(bool), typeof(InsertSheetView));

        #endregion

        /// <summary>
        /// Plain field rather than a dependency property, so assigning it raises no binding change.
        /// </summary>
        public string lspecFile;

        #endregion

        #region Properties
        /// <summary>
        /// Each wrapper goes through GetValue and SetValue, so code and XAML bindings read and
        /// write the same stored value.
        /// </summary>
        public string ErrorMessage
        {
            get => (string)GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }

        public ObservableCollection<ElementType> ViewportTypes
        {
            get => (ObservableCollection<ElementType>)GetValue(ViewportTypesProperty);
            set => SetValue(ViewportTypesProperty, value);
        }

        public ElementType SelViewportType
        {
            get => (ElementType)GetValue(SelViewportTypeProperty);
            set => SetValue(SelViewportTypeProperty, value);
        }

        public ObservableCollection<OptSet> OptionSets
        {
            get => (ObservableCollection<OptSet>)GetValue(OptionSetsProperty);
            set => SetValue(OptionSetsProperty, value);
        }

        public ObservableCollection<SolvedOptionSet> SolvedOptionSets
        {
            get => (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsProperty);
            set => SetValue(SolvedOptionSetsProperty, value);
        }

        public ObservableCollection<SolvedOptionSet> SolvedOptionSetsFiltered
        {
            get => (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsFilteredProperty);
            set => SetValue(SolvedOptionSetsFilteredProperty, value);
        }

        public ObservableCollection<ViewGroup> SourceViewGroups
        {
            get => (ObservableCollection<ViewGroup>)GetValue(SourceViewGroupsProperty);
            set => SetValue(SourceViewGroupsProperty, value);
        }

        public bool ShowAllOptSets
        {
            get => (bool)GetValue(ShowAllOptSetsProperty);
            set => SetValue(ShowAllOptSetsProperty, value);
        }

        public bool ShowAllSourceViews
        {
            get => (bool)GetValue(ShowAllSourceViewsProperty);
            set => SetValue(ShowAllSourceViewsProperty, value);
        }

        public bool ShowPlacedViews
        {
            get => (bool)GetValue(ShowPlacedViewsProperty);
            set => SetValue(ShowPlacedViewsProperty, value);
        }
        #endregion

        #region Constructors
        /// <summary>
        /// InitializeComponent runs first, then every collection the XAML binds to is replaced by
        /// an empty one so bindings never see null. Both summary flags start true, while
        /// ShowPlacedViews keeps its default false. SolvedOptionSetsFiltered stays empty until
        /// UpdateFilteredViews runs.
        /// </summary>
        public InsertSheetView()
        {
            this.InitializeComponent();
            // Initialize member variables
            this.ViewportTypes = [];
            this.SolvedOptionSets = [];
            this.SolvedOptionSetsFiltered = [];
            this.OptionSets = [];
            this.SourceViewGroups = [];
            this.ShowAllOptSets = true;
            this.ShowAllSourceViews = true;

            // Set the window datacontext to this class
            this.DataContext = this;
        }
        #endregion

        #region Events
        /// <summary>
        /// Clearing DataContext drops the bindings that point back at this window once it is
        /// closed.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            // This forces a release of the datacontext the window so it doesn't leak any memory
            this.DataContext = null;
        }

        /// <summary>
        /// Copies the current value of the header flag to every option set, then refilters so the
        /// solved tree follows the new selection.
        /// </summary>
        private void ShowAllOptSets_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ShowAllOptSets_Click)}");
            foreach (OptSet ost in this.OptionSets)
            {
                ost.IsSelected = this.ShowAllOptSets;
            }
            this.UpdateFilteredViews();
        }

        /// <summary>
        /// Recomputes the summary after one option set changed: it stays true only if none is
        /// unselected, so with three sets and one cleared it becomes false, and with an empty list
        /// it stays true.
        /// </summary>
        private void OptionSet_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(OptionSet_Click)}");
            this.ShowAllOptSets = true;
            foreach (OptSet ost in this.OptionSets)
            {
                if (!ost.IsSelected)
                {
                    this.ShowAllOptSets = false;
                    break;
                }
            }
            this.UpdateFilteredViews();
        }

        /// <summary>
        /// Sets the flag and every option set to selected, then refilters.
        /// </summary>
        private void CheckAllOptSets_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CheckAllOptSets_Click)}");
            this.ShowAllOptSets = true;
            foreach (OptSet ost in this.OptionSets)
            {
                ost.IsSelected = true;
            }
            this.UpdateFilteredViews();
        }

        /// <summary>
        /// Mirror of CheckAllOptSets_Click: clears the flag and every option set, so the refilter
        /// yields an empty tree.
        /// </summary>
        private void UncheckAllOptSets_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(UncheckAllOptSets_Click)}");
            this.ShowAllOptSets = false;
            foreach (OptSet ost in this.OptionSets)
            {
                ost.IsSelected = false;
            }
            this.UpdateFilteredViews();
        }

        /// <summary>
        /// Pushes the header flag down to every group and every view inside it, so group boxes and
        /// view boxes agree before refiltering.
        /// </summary>
        private void ShowAllSourceViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ShowAllSourceViews_Click)}");
            foreach (ViewGroup svg in this.SourceViewGroups)
            {
                svg.IsChecked = this.ShowAllSourceViews;
                foreach (ViewModel svm in svg.Views)
                {
                    svm.IsChecked = this.ShowAllSourceViews;
                }
            }
            this.UpdateFilteredViews();
        }

        /// <summary>
        /// Checks every group and view and sets the summary flag to match before refiltering.
        /// </summary>
        private void CheckAllSourceViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CheckAllSourceViews_Click)}");
            foreach (ViewGroup svg in this.SourceViewGroups)
            {
                svg.IsChecked = true;
                foreach (ViewModel svm in svg.Views)
                {
                    svm.IsChecked = true;
                }
            }
            this.ShowAllSourceViews = true;
            this.UpdateFilteredViews();
        }

        /// <summary>
        /// Clears every group and view, which makes UpdateFilteredViews find no checked source view
        /// and return an empty tree.
        /// </summary>
        private void UncheckAllSourceViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(UncheckAllSourceViews_Click)}");
            foreach (ViewGroup svg in this.SourceViewGroups)
            {
                svg.IsChecked = false;
                foreach (ViewModel svm in svg.Views)
                {
                    svm.IsChecked = false;
                }
            }
            this.ShowAllSourceViews = false;
            this.UpdateFilteredViews();
        }

        /// <summary>
        /// The clicked checkbox's DataContext must be a ViewGroup; its state is copied to all of
        /// its views. The summary is then rebuilt. The inner break only leaves the view loop, but
        /// the flag is already false by then. For example, one group checked with one unchecked
        /// view gives false.
        /// </summary>
        private void SourceViewGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(SourceViewGroup_Click)}");
            CheckBox cb = (CheckBox)sender;
            ViewGroup vg = (ViewGroup)cb.DataContext;
            foreach (ViewModel vm in vg.Views)
            {
                vm.IsChecked = vg.IsChecked;
            }

            this.ShowAllSourceViews = true;
            foreach (ViewGroup svg in this.SourceViewGroups)
            {
                if (svg.IsChecked == false)
                {
                    this.ShowAllSourceViews = false;
                    break;
                }
                foreach (ViewModel svm in svg.Views)
                {
                    if (svm.IsChecked == false)
                    {
                        this.ShowAllSourceViews = false;
                        break;
                    }
                }
            }
            this.UpdateFilteredViews();
        }

        /// <summary>
        /// Derives each group's box from its views: checked only when no view in it is unchecked,
        /// so an empty group counts as checked. It then recomputes the summary flag in the same way
        /// as SourceViewGroup_Click and refilters.
        /// </summary>
        private void SourceView_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(SourceView_Click)}");
            foreach (ViewGroup svg in this.SourceViewGroups)
            {
                bool groupChecked = true;
                foreach (ViewModel vm in svg.Views)
                {
                    if (vm.IsChecked == false)
                    {
                        groupChecked = false;
                        break;
                    }
                }
                svg.IsChecked = groupChecked;
            }

            this.ShowAllSourceViews = true;
            foreach (ViewGroup svg in this.SourceViewGroups)
            {
                if (svg.IsChecked == false)
                {
                    this.ShowAllSourceViews = false;
                    break;
                }
                foreach (ViewModel vm in svg.Views)
                {
                    if (vm.IsChecked == false)
                    {
                        this.ShowAllSourceViews = false;
                        break;
                    }
                }
            }
            this.UpdateFilteredViews();
        }

        /// <summary>
        /// Acts on the filtered tree directly and does not refilter. The set's state goes to each
        /// of its groups, but only to views whose IsEnabled is true, so disabled views keep
        /// whatever state they had.
        /// </summary>
        private void SolvedOptionSet_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(SolvedOptionSet_Click)}");
            CheckBox cb = (CheckBox)sender;
            SolvedOptionSet sos = (SolvedOptionSet)cb.DataContext;
            foreach (ViewGroup vg in sos.ViewGroups)
            {
                vg.IsChecked = sos.IsChecked;
                foreach (ViewModel vm in vg.Views)
                {
                    if (vm.IsEnabled)
                    {
                        vm.IsChecked = sos.IsChecked;
                    }
                }
            }
        }

        /// <summary>
        /// Same rule one level down: the group's state is copied only to its enabled views.
        /// </summary>
        private void SolvedViewGroup_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(SolvedViewGroup_Click)}");
            CheckBox cb = (CheckBox)sender;
            ViewGroup sosvg = (ViewGroup)cb.DataContext;
            foreach (ViewModel vm in sosvg.Views)
            {
                if (vm.IsEnabled)
                {
                    vm.IsChecked = sosvg.IsChecked;
                }
            }
        }

        /// <summary>
        /// Checks every set and group in the filtered tree, but views with IsEnabled false stay as
        /// they are.
        /// </summary>
        private void CheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CheckAll_Click)}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            {
                sos.IsChecked = true;
                foreach (ViewGroup vg in sos.ViewGroups)
                {
                    vg.IsChecked = true;
                    foreach (ViewModel vm in vg.Views)
                    {
                        if (vm.IsEnabled)
                        {
                            vm.IsChecked = true;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Unlike CheckAll_Click, this also clears disabled views, so afterwards nothing in the
        /// filtered tree is checked and OK cannot run.
        /// </summary>
        private void UncheckAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(UncheckAll_Click)}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            {
                sos.IsChecked = false;
                foreach (ViewGroup vg in sos.ViewGroups)
                {
                    vg.IsChecked = false;
                    foreach (ViewModel vm in vg.Views)
                    {
                        vm.IsChecked = false;
                    }
                }
            }
        }

        /// <summary>
        /// Delegates expansion to each set's own ExpandAll, covering only sets currently in the
        /// filtered tree.
        /// </summary>
        private void ExpandAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ExpandAll_Click)}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            {
                sos.ExpandAll(true);
            }
        }

        private void CollapseAll_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CollapseAll_Click)}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            {
                sos.ExpandAll (false);
            }
        }

        /// <summary>
        /// Only refilters; ShowPlacedViews is read inside UpdateFilteredViews.
        /// </summary>
        private void ShowPlacedViews_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ShowPlacedViews_Click)}");
            this.UpdateFilteredViews();
        }
        #endregion

        #region Methods
        /// <summary>
        /// Builds a new filtered tree in three nested passes. A solved set is kept only if a
        /// selected option set has the same code. A group is kept only if a source group has the
        /// same name. A view is kept only if that source group has a checked view whose title
        /// equals the view's source name. All of these matches ignore case. Kept views are new
        /// objects copied from View, SourceViewName, IsEnabled and ToolTip. IsChecked is not
        /// copied, and the sets and groups are new objects too, so check and expand state in the
        /// previous filtered tree is not carried over.
        /// </summary>
        public void UpdateFilteredViews()
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(UpdateFilteredViews)}");
            List<SolvedOptionSet> tmpSolvedOptionSets = [];
            foreach (SolvedOptionSet sost in this.SolvedOptionSets)
            {
                // Case-insensitive match on Code, limited to selected option sets; no match skips
                // the whole solved set.
                var ostm = this.OptionSets.Where(ostTmp => ostTmp.Code.ToLower() == sost.OptionSet.Code.ToLower() && ostTmp.IsSelected);
                if (ostm.Count() < 1) continue;
                // Only Code and Name of the option set are carried into the copy.
                SolvedOptionSet sostm = new()
                {
                    OptionSet = new(sost.OptionSet.Code, sost.OptionSet.Name)
                };
                foreach (ViewGroup svgt in sost.ViewGroups)
                {
                    // When several source groups share a name, only the first is used for the view
                    // lookup below.
                    var svgm = this.SourceViewGroups.Where(svgTmp => svgTmp.Name.ToLower() == svgt.Name.ToLower());
                    if (svgm.Count() < 1) continue;
                    var svg = svgm.ElementAtOrDefault(0);
                    ViewGroup st = new(svgt.Name);
                    foreach (ViewModel svm in svgt.Views)
                    {
                        // A source view with a null IsChecked counts as unchecked through
                        // GetValueOrDefault. For example, source view "Level 1" checked matches a
                        // solved view whose SourceViewName is "LEVEL 1".
                        var tm = svg!.Views.Where(svmTmp => svmTmp.ViewTitle.ToLower() == svm.SourceViewName.ToLower() && svmTmp.IsChecked.GetValueOrDefault());
                        if (tm.Count() > 0)
                        {
                            // With ShowPlacedViews off, views marked not enabled are dropped even
                            // when their source view is checked.
                            if (
                                !this.ShowPlacedViews
                                && !svm.IsEnabled
                            )
                            { 
                                continue; 
                            }
                            ViewModel nvm = new(svm.View)
                            {
                                SourceViewName = svm.SourceViewName,
                                IsEnabled = svm.IsEnabled,
                                ToolTip = svm.ToolTip
                            };
                            st.Views.Add(nvm);
                        }
                    }
                    // Empty groups are pruned, and below, sets left with no groups are pruned, so
                    // the tree never shows empty branches.
                    if (st.Views.Count > 0) sostm.ViewGroups.Add(st);
                }
                if (sostm.ViewGroups.Count > 0) tmpSolvedOptionSets.Add(sostm);
            }            
            // Assigning a new collection, rather than clearing the old one, lets bindings pick up
            // the whole tree at once.
            this.SolvedOptionSetsFiltered = new(tmpSolvedOptionSets);
        }
        #endregion

        #region Commands
        /// <summary>
        /// Each read of the property builds a new RelayCommand over the same execute and
        /// can-execute methods.
        /// </summary>
        public ICommand OkCommand
        {
            get => new RelayCommand((a) => OkCommand_Execute(), (a) => OkCommand_CanExecute() );
        }

        /// <summary>
        /// Also works as validation feedback: each evaluation rewrites ErrorMessage, clearing it as
        /// soon as one checked view is found and setting the prompt when none is. With an empty
        /// filtered tree it always returns false.
        /// </summary>
        private bool OkCommand_CanExecute()
        {
            foreach (SolvedOptionSet sost in SolvedOptionSetsFiltered)
            {
                foreach (ViewGroup svg in sost.ViewGroups)
                {
                    foreach (ViewModel svm in svg.Views)
                    {
                        // A null IsChecked reads as false here.
                        if (svm.IsChecked!.GetValueOrDefault())
                        {
                            this.ErrorMessage = "";
                            return true;
                        }
                    }
                }
            }
            this.ErrorMessage = "Please select view(s) to insert.";
            return false;
        }

        /// <summary>
        /// The caller reads DialogResult true to know the selection was confirmed, then reads the
        /// checked views from the window's properties.
        /// </summary>
        private void OkCommand_Execute()
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(OkCommand_Execute)}");
            this.DialogResult = true;
            this.Close();
        }

        public ICommand CancelCommand
        {
            get => new RelayCommand((a) => CancelCommand_Execute(), (a) => CancelCommand_CanExecute());
        }

        private bool CancelCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// DialogResult false tells the caller nothing should be inserted.
        /// </summary>
        private void CancelCommand_Execute()
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CancelCommand_Execute)}");
            this.DialogResult = false;
            this.Close();
        }

        public ICommand ViewGroupClickCommand
        {
            // The command parameter is cast straight to ViewGroup, so any other object type fails
            // with a cast error.
            get => new RelayCommand(obj => this.ViewGroupClickCommand_Execute((ViewGroup)obj), ViewGroupClickCommand_CanExecute);
        }

        private bool ViewGroupClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// IsChecked must not be null here, since Value on an empty nullable throws; the group's
        /// state is passed on to its views through CheckAllViews.
        /// </summary>
        private void ViewGroupClickCommand_Execute(ViewGroup vg )
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ViewGroupClickCommand_Execute)}");
            vg.CheckAllViews(vg.IsChecked!.Value, true);
        }

        public ICommand ExpandAllCommand
        {
            get => new RelayCommand((a) => ExpandAllCommand_Execute(), (a) => ExpandAllCommand_CanExecute());
        }

        private bool ExpandAllCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// Unlike ExpandAll_Click, this sets IsExpanded on each set and its groups directly and
        /// reaches no deeper than the groups.
        /// </summary>
        private void ExpandAllCommand_Execute()
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ExpandAllCommand_Execute)}");
            foreach (SolvedOptionSet sost in SolvedOptionSetsFiltered)
            {
                sost.IsExpanded = true;
                foreach (ViewGroup vgt in sost.ViewGroups)
                {
                    vgt.IsExpanded = true;
                }
            }
        }

        public ICommand CollapseAllCommand
        {
            get => new RelayCommand((a) => CollapseAllCommand_Execute(), (a) => CollapseAllCommand_CanExecute());
        }

        private bool CollapseAllCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// Mirror of ExpandAllCommand_Execute, collapsing sets and their groups in the filtered
        /// tree only.
        /// </summary>
        private void CollapseAllCommand_Execute()
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CollapseAllCommand_Execute)}");
            foreach (SolvedOptionSet sost in SolvedOptionSetsFiltered)
            {
                sost.IsExpanded = false;
                foreach (ViewGroup vgt in sost.ViewGroups)
                {
                    vgt.IsExpanded = false;
                }
            }
        }

        public ICommand CheckAllCommand
        {
            get => new RelayCommand((a) => CheckAllCommand_Execute(), (a) => CheckAllCommand_CanExecute());
        }

        private bool CheckAllCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// Marks each set and group checked, then lets each group's CheckAllViews set its views;
        /// the second argument here is false, unlike the group click command.
        /// </summary>
        private void CheckAllCommand_Execute()
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CheckAllCommand_Execute)}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            {
                sos.IsChecked = true;
                foreach (ViewGroup vg in sos.ViewGroups)
                {
                    vg.IsChecked = true;
                    vg.CheckAllViews(true, false);
                }
            }
        }

        public ICommand UncheckAllCommand
        {
            get => new RelayCommand((a) => UncheckAllCommand_Execute(), (a) => UncheckAllCommand_CanExecute());
        }

        private bool UncheckAllCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// Clears every set and group in the filtered tree and passes false to CheckAllViews for
        /// their views, so OkCommand_CanExecute then reports the prompt.
        /// </summary>
        private void UncheckAllCommand_Execute()
        {
            Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(UncheckAllCommand_Execute)}");
            foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            {
                sos.IsChecked = false;
                foreach (ViewGroup vg in sos.ViewGroups)
                {
                    vg.IsChecked = false;
                    vg.CheckAllViews(false, false);
                }

            }
        }
        #endregion
    }
}
