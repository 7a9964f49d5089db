/*
 * Backs a WPF dialog where the user narrows a tree of option sets, view groups and views with two
 * filter panels, then confirms which views to insert. The caller fills OptionSets,
 * SourceViewGroups, SolvedOptionSets and ViewportTypes, all exposed as dependency properties with
 * the window itself as DataContext. Each change in the option-set or source-view filters ends in
 * UpdateFilteredViews, which rebuilds SolvedOptionSetsFiltered as a fresh copy of SolvedOptionSets
 * holding only matching items. The check, expand and command handlers then work on that filtered
 * copy. The Ok command is available only while some filtered view is checked, and Ok or Cancel
 * closes the window with the matching DialogResult.
 */
namespace GarbeRen.Revit.Views;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
public partial class InsertSheetView : Window
{
    public string lspecFile;

    private void Window_Closed(object sender, EventArgs e)
    {
        // The constructor made the window its own DataContext, so clearing it after close detaches
        // the bindings from the collections this window exposes.
        this.DataContext = null;
    }

    /// <summary>
    /// Master checkbox handler for the option-set filter: reads ShowAllOptSets as the master state,
    /// copies it to every option set, then rebuilds the filtered tree so the change shows.
    /// </summary>
    private void ShowAllOptSets_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ShowAllOptSets_Click)}");
        foreach (OptSet ost in OptionSets)
            ost.IsSelected = ShowAllOptSets;
        UpdateFilteredViews();
    }

    /// <summary>
    /// Handler for a single option-set checkbox; it recomputes the master flag as true only when
    /// every option set is selected (an empty list also gives true), then rebuilds. Example: with
    /// three sets where the second is unselected, the loop stops there and ShowAllOptSets becomes
    /// false.
    /// </summary>
    private void OptionSet_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(OptionSet_Click)}");
        ShowAllOptSets = true;
        foreach (OptSet ost in OptionSets)
        {
            if (!ost.IsSelected)
            {
                ShowAllOptSets = false;
                break;
            }
        }

        UpdateFilteredViews();
    }

    /// <summary>
    /// Selects every option set and sets the master flag to match directly, so no recount is needed
    /// before the rebuild.
    /// </summary>
    private void CheckAllOptSets_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CheckAllOptSets_Click)}");
        ShowAllOptSets = true;
        foreach (OptSet ost in OptionSets)
            ost.IsSelected = true;
        UpdateFilteredViews();
    }

    /// <summary>
    /// Mirror of CheckAllOptSets_Click: clears every option set and the master flag, which leaves
    /// the filtered tree empty after the rebuild.
    /// </summary>
    private void UncheckAllOptSets_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(UncheckAllOptSets_Click)}");
        ShowAllOptSets = false;
        foreach (OptSet ost in OptionSets)
            ost.IsSelected = false;
        UpdateFilteredViews();
    }

    /// <summary>
    /// Copies the master source-view state to every group and every view in it, so group and view
    /// checkboxes agree afterwards; the rebuild then matches solved views against these view
    /// states.
    /// </summary>
    private void ShowAllSourceViews_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ShowAllSourceViews_Click)}");
        foreach (ViewGroup svg in SourceViewGroups)
        {
            svg.IsChecked = ShowAllSourceViews;
            foreach (ViewModel svm in svg.Views)
                svm.IsChecked = ShowAllSourceViews;
        }

        UpdateFilteredViews();
    }

    /// <summary>
    /// Unlike the master-checkbox handler, this sets ShowAllSourceViews itself after checking every
    /// group and view, so the master checkbox follows.
    /// </summary>
    private void CheckAllSourceViews_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CheckAllSourceViews_Click)}");
        foreach (ViewGroup svg in SourceViewGroups)
        {
            svg.IsChecked = true;
            foreach (ViewModel svm in svg.Views)
                svm.IsChecked = true;
        }

        ShowAllSourceViews = true;
        UpdateFilteredViews();
    }

    private void UncheckAllSourceViews_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(UncheckAllSourceViews_Click)}");
        foreach (ViewGroup svg in SourceViewGroups)
        {
            svg.IsChecked = false;
            foreach (ViewModel svm in svg.Views)
                svm.IsChecked = false;
        }

        ShowAllSourceViews = false;
        UpdateFilteredViews();
    }

    /// <summary>
    /// Handler for a source view group checkbox. The sender must be a CheckBox whose DataContext is
    /// a ViewGroup, or the casts throw. The group's state, possibly null, is pushed down to its
    /// views before the master flag is recomputed.
    /// </summary>
    private void SourceViewGroup_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(SourceViewGroup_Click)}");
        CheckBox cb = (CheckBox)sender;
        ViewGroup svg = (ViewGroup)cb.DataContext;
        foreach (ViewModel svm in svg.Views)
            svm.IsChecked = svg.IsChecked;
        // flag stays true only if no group and no view is exactly false; null is not equal to
        // false, so an indeterminate item does not clear it. The inner break only leaves the view
        // loop, but flag is already false by then and later passes never set it back.
        bool flag = true;
        foreach (ViewGroup svgTmp in SourceViewGroups)
        {
            if (svgTmp.IsChecked == false)
            {
                flag = false;
                break;
            }

            foreach (ViewModel svm in svgTmp.Views)
            {
                if (svm.IsChecked == false)
                {
                    flag = false;
                    break;
                }
            }
        }

        ShowAllSourceViews = flag;
        UpdateFilteredViews();
    }

    /// <summary>
    /// Handler for a single source view checkbox, working bottom-up: first each group's state is
    /// derived from its views, then the master flag from the groups.
    /// </summary>
    private void SourceView_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(SourceView_Click)}");
        foreach (ViewGroup svg in SourceViewGroups)
        {
            // A group becomes true when none of its views is false, which includes a group with no
            // views. Example: views checked, checked, unchecked make the group false; all three
            // checked make it true.
            bool flag = true;
            foreach (ViewModel svm in svg.Views)
            {
                if (svm.IsChecked == false)
                {
                    flag = false;
                    break;
                }
            }

            svg.IsChecked = flag;
        }

        // Because every group was just set from its views, any false view has already made its
        // group false, so the group test alone decides flag2 and the inner view scan never changes
        // it.
        bool flag2 = true;
        foreach (ViewGroup svg in SourceViewGroups)
        {
            if (svg.IsChecked == false)
            {
                flag2 = false;
                break;
            }

            foreach (ViewModel svm in svg.Views)
            {
                if (svm.IsChecked == false)
                {
                    flag2 = false;
                    break;
                }
            }
        }

        ShowAllSourceViews = flag2;
        UpdateFilteredViews();
    }

    /// <summary>
    /// Handler for a set checkbox in the filtered tree. It pushes the set's state to each of its
    /// groups and to each view whose IsEnabled is true; disabled views keep their own state. It
    /// edits the displayed items directly and does not call UpdateFilteredViews, which would
    /// replace them with new objects.
    /// </summary>
    private void SolvedOptionSet_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(SolvedOptionSet_Click)}");
        CheckBox cb = (CheckBox)sender;
        SolvedOptionSet sos = (SolvedOptionSet)cb.DataContext;
        foreach (ViewGroup svg in sos.ViewGroups)
        {
            svg.IsChecked = sos.IsChecked;
            foreach (ViewModel svm in svg.Views)
            {
                if (svm.IsEnabled)
                    svm.IsChecked = sos.IsChecked;
            }
        }
    }

    /// <summary>
    /// Same downward push for one filtered group: the sender's DataContext must be a ViewGroup, and
    /// only enabled views follow its state.
    /// </summary>
    private void SolvedViewGroup_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(SolvedViewGroup_Click)}");
        CheckBox cb = (CheckBox)sender;
        ViewGroup svg = (ViewGroup)cb.DataContext;
        foreach (ViewModel svm in svg.Views)
        {
            if (svm.IsEnabled)
                svm.IsChecked = svg.IsChecked;
        }
    }

    /// <summary>
    /// Checks every filtered set and group and every enabled view; views with IsEnabled false stay
    /// as they were.
    /// </summary>
    private void CheckAll_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CheckAll_Click)}");
        foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
        {
            sos.IsChecked = true;
            foreach (ViewGroup svg in sos.ViewGroups)
            {
                svg.IsChecked = true;
                foreach (ViewModel svm in svg.Views)
                {
                    if (svm.IsEnabled)
                        svm.IsChecked = true;
                }
            }
        }
    }

    /// <summary>
    /// Unlike CheckAll_Click, this clears every view, including disabled ones.
    /// </summary>
    private void UncheckAll_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(UncheckAll_Click)}");
        foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
        {
            sos.IsChecked = false;
            foreach (ViewGroup svg in sos.ViewGroups)
            {
                svg.IsChecked = false;
                foreach (ViewModel svm in svg.Views)
                    svm.IsChecked = false;
            }
        }
    }

    /// <summary>
    /// Expansion is left to each filtered set's ExpandAll, with true here and false in
    /// CollapseAll_Click.
    /// </summary>
    private void ExpandAll_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ExpandAll_Click)}");
        foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            sos.ExpandAll(true);
    }

    private void CollapseAll_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CollapseAll_Click)}");
        foreach (SolvedOptionSet sos in SolvedOptionSetsFiltered)
            sos.ExpandAll(false);
    }

    /// <summary>
    /// Nothing changes here; UpdateFilteredViews reads ShowPlacedViews itself when deciding whether
    /// to keep views whose IsEnabled is false.
    /// </summary>
    private void ShowPlacedViews_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ShowPlacedViews_Click)}");
        UpdateFilteredViews();
    }

    /// <summary>
    /// Rebuilds SolvedOptionSetsFiltered from SolvedOptionSets. A solved set survives only if its
    /// code matches a selected OptSet. A group survives only if a source group of the same name
    /// exists. A view survives only if that source group holds a checked view whose ViewTitle
    /// equals the view's SourceViewName. Each comparison lowercases both sides before an ordinal
    /// compare, so case is ignored.
    /// </summary>
    public void UpdateFilteredViews()
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(UpdateFilteredViews)}");
        // Results go into a plain list that is wrapped once at the end, so the bound collection is
        // replaced in one assignment instead of raising a change for each added item.
        var solvedOptSetsTmp = new List<SolvedOptionSet>();
        foreach (var sosTmp in SolvedOptionSets)
        {
            // Example: a solved set with code "A1" matches an OptSet with code "a1" only while
            // that OptSet is selected; with no match the whole set is skipped.
            var optSetsTmp = OptionSets.Where(ostTmp => string.CompareOrdinal(ostTmp.Code.ToLower(), sosTmp.OptionSet.Code.ToLower()) == 0 && ostTmp.IsSelected);
            if (optSetsTmp.Count() < 1)
                continue;

            var solvedOptSetTmp = new SolvedOptionSet();
            // The new set and its OptSet carry only code and name, so the filtered tree never
            // shares set objects with SolvedOptionSets.
            solvedOptSetTmp.OptionSet = new OptSet(sosTmp.OptionSet.Code, sosTmp.OptionSet.Name);
            foreach (var vgTmp in sosTmp.ViewGroups)
            {
                var vgsTmp = SourceViewGroups.Where(svgTmp => string.CompareOrdinal(svgTmp.Name.ToLower(), vgTmp.Name.ToLower()) == 0);
                if (vgsTmp.Count() < 1)
                    continue;

                // When several source groups share a name, ignoring case, the first is used for
                // view matching.
                var vgSource = vgsTmp.ElementAtOrDefault(0);
                var vgTmpNew = new ViewGroup(vgTmp.Name);
                foreach (var svmTmp in vgTmp.Views)
                {
                    // IsChecked ?? false treats an indeterminate or unset source view as
                    // unchecked.
                    var svmsTmp = vgSource.Views.Where(srcVmTmp => string.CompareOrdinal(srcVmTmp.ViewTitle.ToLower(), svmTmp.SourceViewName.ToLower()) == 0 && (srcVmTmp.IsChecked ?? false));
                    if (svmsTmp.Count() > 0)
                    {
                        // Views with IsEnabled false are kept only while ShowPlacedViews is true.
                        // The constructor never sets ShowPlacedViews, so it starts false and these
                        // views are hidden by default.
                        if (!ShowPlacedViews && !svmTmp.IsEnabled)
                            continue;

                        // Only SourceViewName, IsEnabled and ToolTip are copied from the solved
                        // item; any other state of the new item comes from its constructor.
                        var svmTmpNew = new ViewModel(svmTmp.View);
                        svmTmpNew.SourceViewName = svmTmp.SourceViewName;
                        svmTmpNew.IsEnabled = svmTmp.IsEnabled;
                        svmTmpNew.ToolTip = svmTmp.ToolTip;
                        vgTmpNew.Views.Add(svmTmpNew);
                    }
                }

                // Empty groups, and below them empty sets, are dropped, so no branch without views
                // appears. Example: a group whose three views all fail the source check is
                // omitted, and if it was the set's only group the set is omitted too.
                if (vgTmpNew.Views.Count > 0)
                    solvedOptSetTmp.ViewGroups.Add(vgTmpNew);
            }

            if (solvedOptSetTmp.ViewGroups.Count > 0)
                solvedOptSetsTmp.Add(solvedOptSetTmp);
        }

        // Assigning a new collection changes the dependency property, so bound controls pick up
        // the rebuilt tree.
        SolvedOptionSetsFiltered = new ObservableCollection<SolvedOptionSet>(solvedOptSetsTmp);
    }

    #region Commands

    #region OkCommand

    /// <summary>
    ///   Returns an instance of the command.
    /// </summary>
    /// <value> The command. </value>
    public ICommand OkCommand => new RelayCommand(param => OkCommand_Execute(), param => OkCommand_CanExecute());

    /// <summary>
    /// Scans the filtered tree for any view whose IsChecked is exactly true; null counts as
    /// unchecked. As a side effect it sets ErrorMessage to empty on success and to a prompt
    /// otherwise, so the message follows each evaluation of the command's availability.
    /// </summary>
    private bool OkCommand_CanExecute()
    {
        foreach (var sosTmp in SolvedOptionSetsFiltered)
        {
            foreach (var vgTmp in sosTmp.ViewGroups)
            {
                foreach (var vmTmp in vgTmp.Views)
                {
                    if (vmTmp.IsChecked == true)
                    {
                        ErrorMessage = "";
                        return true;
                    }
                }
            }
        }

        ErrorMessage = "Please select view(s) to insert.";
        return false;
    }

    private void OkCommand_Execute()
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(OkCommand_Execute)}");
        // True reports acceptance to the code that opened the window with ShowDialog; WPF throws
        // InvalidOperationException if the window was not shown modally.
        DialogResult = true;
        Close();
    }

    #endregion

    #region CancelCommand

    /// <summary>
    ///   Returns an instance of the command.
    /// </summary>
    /// <value> The command. </value>
    public ICommand CancelCommand => new RelayCommand(param => CancelCommand_Execute(), param => CancelCommand_CanExecute());

    private bool CancelCommand_CanExecute()
    {
        return true;
    }

    private void CancelCommand_Execute()
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CancelCommand_Execute)}");
        // False reports cancellation to the caller of ShowDialog.
        DialogResult = false;
        Close();
    }

    #endregion

    #region ViewGroupClickCommand

    /// <summary>
    ///   Returns an instance of the command.
    /// </summary>
    /// <value>The command.</value>
    public ICommand ViewGroupClickCommand => new RelayCommand(param => ViewGroupClickCommand_Execute((ViewGroup)param), ViewGroupClickCommand_CanExecute);

    private bool ViewGroupClickCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// The command parameter must be a ViewGroup, and its IsChecked must have a value, since
    /// Nullable.Value throws InvalidOperationException on null. The group's state is then applied
    /// to its views through CheckAllViews.
    /// </summary>
    private void ViewGroupClickCommand_Execute(ViewGroup vg)
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ViewGroupClickCommand_Execute)}");
        vg.CheckAllViews(vg.IsChecked.Value, true);
    }

    #endregion

    #region ExpandAllCommand

    /// <summary>
    ///   Returns an instance of the command.
    /// </summary>
    /// <value> The command. </value>
    public ICommand ExpandAllCommand => new RelayCommand(param => ExpandAllCommand_Execute(), param => ExpandAllCommand_CanExecute());

    private bool ExpandAllCommand_CanExecute()
    {
        return true;
    }

    /// <summary>
    /// Sets IsExpanded directly on each filtered set and each of its groups, leaving views
    /// unchanged.
    /// </summary>
    private void ExpandAllCommand_Execute()
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(ExpandAllCommand_Execute)}");
        foreach (var sosTmp in SolvedOptionSetsFiltered)
        {
            sosTmp.IsExpanded = true;
            foreach (var vgTmp in sosTmp.ViewGroups)
                vgTmp.IsExpanded = true;
        }
    }

    #endregion

    #region CollapseAllCommand

    /// <summary>
    ///   Returns an instance of the command.
    /// </summary>
    /// <value> The command. </value>
    public ICommand CollapseAllCommand => new RelayCommand(param => CollapseAllCommand_Execute(), param => CollapseAllCommand_CanExecute());

    private bool CollapseAllCommand_CanExecute()
    {
        return true;
    }

    /// <summary>
    /// Mirror of ExpandAllCommand_Execute with IsExpanded false at both levels.
    /// </summary>
    private void CollapseAllCommand_Execute()
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CollapseAllCommand_Execute)}");
        foreach (var sosTmp in SolvedOptionSetsFiltered)
        {
            sosTmp.IsExpanded = false;
            foreach (var vgTmp in sosTmp.ViewGroups)
                vgTmp.IsExpanded = false;
        }
    }

    #endregion

    #region CheckAllCommand

    /// <summary>
    ///   Returns an instance of the command.
    /// </summary>
    /// <value> The command. </value>
    public ICommand CheckAllCommand => new RelayCommand(param => CheckAllCommand_Execute(), param => CheckAllCommand_CanExecute());

    private bool CheckAllCommand_CanExecute()
    {
        return true;
    }

    /// <summary>
    /// Checks sets and groups, then hands the view level to CheckAllViews with false as its second
    /// argument, whereas ViewGroupClickCommand_Execute passes true.
    /// </summary>
    private void CheckAllCommand_Execute()
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(CheckAllCommand_Execute)}");
        foreach (var sosTmp in SolvedOptionSetsFiltered)
        {
            sosTmp.IsChecked = true;
            foreach (var vgTmp in sosTmp.ViewGroups)
            {
                vgTmp.IsChecked = true;
                vgTmp.CheckAllViews(true, false);
            }
        }
    }

    #endregion

    #region UncheckAllCommand

    /// <summary>
    ///   Returns an instance of the command.
    /// </summary>
    /// <value> The command. </value>
    public ICommand UncheckAllCommand => new RelayCommand(param => UncheckAllCommand_Execute(), param => UncheckAllCommand_CanExecute());

    private bool UncheckAllCommand_CanExecute()
    {
        return true;
    }

    /// <summary>
    /// Mirror of CheckAllCommand_Execute, clearing sets and groups and calling CheckAllViews with
    /// false for both arguments.
    /// </summary>
    private void UncheckAllCommand_Execute()
    {
        Logger.LogDebug($"{nameof(InsertSheetView)}.{nameof(UncheckAllCommand_Execute)}");
        foreach (var sosTmp in SolvedOptionSetsFiltered)
        {
            sosTmp.IsChecked = false;
            foreach (var vgTmp in sosTmp.ViewGroups)
            {
                vgTmp.IsChecked = false;
                vgTmp.CheckAllViews(false, false);
            }
        }
    }

    #endregion

    #endregion

    #region Constructors

    /// <summary>
    /// Every collection is created empty before DataContext is set to the window, so bindings
    /// resolve to empty lists rather than null. SolvedOptionSetsFiltered stays empty until
    /// UpdateFilteredViews runs.
    /// </summary>
    public InsertSheetView()
        : base()
    {
        // This call is required by the designer.
        InitializeComponent();

        // Add any initialization after the InitializeComponent() call.
        ViewportTypes = new ObservableCollection<ElementType>();
        SolvedOptionSets = new ObservableCollection<SolvedOptionSet>();
        SolvedOptionSetsFiltered = new ObservableCollection<SolvedOptionSet>();
        OptionSets = new ObservableCollection<OptSet>();
        SourceViewGroups = new ObservableCollection<ViewGroup>();
        // Both master flags start true, while ShowPlacedViews keeps its registered default of
        // false.
        ShowAllOptSets = true;
        ShowAllSourceViews = true;
        DataContext = this;
    }

    #endregion

        /// <summary>
        /// Each property is registered without metadata, so it starts at its type's default: false
        /// for the bool flags and null for the rest until assigned.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(InsertSheetView));

        public static readonly DependencyProperty ViewportTypesProperty = DependencyProperty.Register("ViewportTypes", typeof(ObservableCollection<ElementType>), typeof(InsertSheetView));

        public static readonly DependencyProperty SelViewportTypeProperty = DependencyProperty.Register("SelViewportType", typeof(ElementType), typeof(InsertSheetView));

        public static readonly DependencyProperty OptionSetsProperty = DependencyProperty.Register("OptionSets", typeof(ObservableCollection<OptSet>), typeof(InsertSheetView));

        public static readonly DependencyProperty SolvedOptionSetsProperty = DependencyProperty.Register("SolvedOptionSets", typeof(ObservableCollection<SolvedOptionSet>), typeof(InsertSheetView));

        public static readonly DependencyProperty SolvedOptionSetsFilteredProperty = DependencyProperty.Register("SolvedOptionSetsFiltered", typeof(ObservableCollection<SolvedOptionSet>), typeof(InsertSheetView));

        public static readonly DependencyProperty SourceViewGroupsProperty = DependencyProperty.Register("SourceViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(InsertSheetView));

        public static readonly DependencyProperty ShowAllOptSetsProperty = DependencyProperty.Register("ShowAllOptSets", typeof(bool), typeof(InsertSheetView));

        public static readonly DependencyProperty ShowAllSourceViewsProperty = DependencyProperty.Register("ShowAllSourceViews", typeof(bool), typeof(InsertSheetView));

        public static readonly DependencyProperty ShowPlacedViewsProperty = DependencyProperty.Register("ShowPlacedViews", typeof(bool), typeof(InsertSheetView));

        /// <summary>
        /// Holds the prompt that OkCommand_CanExecute writes; it is empty while any filtered view
        /// is checked.
        /// </summary>
        public string ErrorMessage
        {
            get
            {
                return global::Microsoft.VisualBasic.CompilerServices.Conversions.ToString(GetValue(ErrorMessageProperty));
            }

            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }

        public ObservableCollection<ElementType> ViewportTypes
        {
            get
            {
                return (ObservableCollection<ElementType>)GetValue(ViewportTypesProperty);
            }

            set
            {
                SetValue(ViewportTypesProperty, value);
            }
        }

        public ElementType SelViewportType
        {
            get
            {
                return (ElementType)GetValue(SelViewportTypeProperty);
            }

            set
            {
                SetValue(SelViewportTypeProperty, value);
            }
        }

        public ObservableCollection<OptSet> OptionSets
        {
            get
            {
                return (ObservableCollection<OptSet>)GetValue(OptionSetsProperty);
            }

            set
            {
                SetValue(OptionSetsProperty, value);
            }
        }

        /// <summary>
        /// The complete input tree; UpdateFilteredViews only reads it and never changes its items.
        /// </summary>
        public ObservableCollection<SolvedOptionSet> SolvedOptionSets
        {
            get
            {
                return (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsProperty);
            }

            set
            {
                SetValue(SolvedOptionSetsProperty, value);
            }
        }

        /// <summary>
        /// Replaced as a whole by UpdateFilteredViews, while the check and expand handlers edit the
        /// items inside it.
        /// </summary>
        public ObservableCollection<SolvedOptionSet> SolvedOptionSetsFiltered
        {
            get
            {
                return (ObservableCollection<SolvedOptionSet>)GetValue(SolvedOptionSetsFilteredProperty);
            }

            set
            {
                SetValue(SolvedOptionSetsFilteredProperty, value);
            }
        }

        /// <summary>
        /// Source-view filter panel; its view check states decide which solved views
        /// UpdateFilteredViews keeps.
        /// </summary>
        public ObservableCollection<ViewGroup> SourceViewGroups
        {
            get
            {
                return (ObservableCollection<ViewGroup>)GetValue(SourceViewGroupsProperty);
            }

            set
            {
                SetValue(SourceViewGroupsProperty, value);
            }
        }

        /// <summary>
        /// Master state of the option-set filter, kept in step with the individual sets by the
        /// option-set handlers.
        /// </summary>
        public bool ShowAllOptSets
        {
            get
            {
                return global::Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(GetValue(ShowAllOptSetsProperty));
            }

            set
            {
                SetValue(ShowAllOptSetsProperty, value);
            }
        }

        /// <summary>
        /// Master state of the source-view filter; the source handlers set it true only when no
        /// group or view is false.
        /// </summary>
        public bool ShowAllSourceViews
        {
            get
            {
                return global::Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(GetValue(ShowAllSourceViewsProperty));
            }

            set
            {
                SetValue(ShowAllSourceViewsProperty, value);
            }
        }

        /// <summary>
        /// While false, UpdateFilteredViews drops solved views whose IsEnabled is false.
        /// </summary>
        public bool ShowPlacedViews
        {
            get
            {
                return global::Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(GetValue(ShowPlacedViewsProperty));
            }

            set
            {
                SetValue(ShowPlacedViewsProperty, value);
            }
        }
}
