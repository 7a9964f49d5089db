/*
 * Backs a WPF window that lists Revit drafting views in a two-level tree by sort and subsort,
 * filters them by name, and lets the user tick some and confirm. The constructor builds a master
 * list of models once. Each search then only changes every model's match flag and rebuilds the
 * group tree from that same list. Check-all and uncheck-all walk the tree and change only matched
 * models, keeping SelElemCount in step. OK copies the ticked models into SelDraftingViews and sets
 * IsNonCloseButtonClicked before closing. Cancel closes without touching either.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.ViewModels;

/// <summary>
/// Derives from DependencyObject so the properties below are WPF dependency properties that the
/// window can bind to and be notified about.
/// </summary>
public class ReplaceViewDraftingViewModel : DependencyObject
{
    /// <summary>
    /// In the code shown, only OkCommand_Execute sets this, and it is never reset. Once set to
    /// true, it tells OK apart from Cancel after the window has closed.
    /// </summary>
    private bool _IsNonCloseButtonClicked;
    public bool IsNonCloseButtonClicked
    {
        get => _IsNonCloseButtonClicked;
        set => _IsNonCloseButtonClicked = value;
    }

    #region Observable Properties
    /// <summary>
    /// Changed here only by the check-all and uncheck-all commands, which add or subtract one for
    /// each model whose selection they actually change.
    /// </summary>
    public static readonly DependencyProperty SelElemCountProperty =
                      DependencyProperty.Register("SelElemCount", typeof(int), typeof(ReplaceViewDraftingViewModel));
    public int SelElemCount
    {
        get { return (int)GetValue(SelElemCountProperty); }
        set { SetValue(SelElemCountProperty, value); }
    }

    public static readonly DependencyProperty ViewDraftingGroupsProperty =
                      DependencyProperty.Register("ViewDraftingGroups", typeof(ObservableCollection<ViewDraftingSortGroup>), typeof(ReplaceViewDraftingViewModel));
    public ObservableCollection<ViewDraftingSortGroup> ViewDraftingGroups
    {
        get { return (ObservableCollection<ViewDraftingSortGroup>)GetValue(ViewDraftingGroupsProperty); }
        set { SetValue(ViewDraftingGroupsProperty, value); }
    }

    /// <summary>
    /// Holds every model created on the first refresh in sorted order. Later searches reuse these
    /// same objects, so selections and flags survive a new filter.
    /// </summary>
    public static readonly DependencyProperty MasterSetDraftingViewsProperty =
                      DependencyProperty.Register("MasterSetDraftingViews", typeof(ObservableCollection<ViewDraftingModel>), typeof(ReplaceViewDraftingViewModel));
    public ObservableCollection<ViewDraftingModel> MasterSetDraftingViews
    {
        get { return (ObservableCollection<ViewDraftingModel>)GetValue(MasterSetDraftingViewsProperty); }
        set { SetValue(MasterSetDraftingViewsProperty, value); }
    }

    public static readonly DependencyProperty SearchDetailProperty =
                      DependencyProperty.Register("SearchDetail", typeof(string), typeof(ReplaceViewDraftingViewModel));
    public string SearchDetail
    {
        get { return (string)GetValue(SearchDetailProperty); }
        set { SetValue(SearchDetailProperty, value); }
    }

    /// <summary>
    /// Starts empty and is replaced only when OK is pressed.
    /// </summary>
    public static readonly DependencyProperty SelDraftingViewsProperty =
                      DependencyProperty.Register("SelDraftingViews", typeof(ObservableCollection<ViewDraftingModel>), typeof(ReplaceViewDraftingViewModel));
    public ObservableCollection<ViewDraftingModel> SelDraftingViews
    {
        get { return (ObservableCollection<ViewDraftingModel>)GetValue(SelDraftingViewsProperty); }
        set { SetValue(SelDraftingViewsProperty, value); }
    }
    #endregion

    #region Helper Methods
    /// <summary>
    /// Works in one of two modes. If the master set is empty, it builds models from
    /// fromViewDrafting. Otherwise it ignores that argument and re-flags the existing models
    /// against detailName. Either way, it then rebuilds ViewDraftingGroups from the master set.
    /// </summary>
    public void RefreshViewDraftingGroups(IEnumerable<ViewDrafting> fromViewDrafting, string detailName = "")
    {
        Logger.LogDebug($"{nameof(ReplaceViewDraftingViewModel)}.{nameof(RefreshViewDraftingGroups)}");

        // The first call after construction takes the else branch because the constructor leaves
        // the master set empty.
        if (MasterSetDraftingViews.Count > 0)
        {
            // Clearing every flag first means a model that matched an earlier search but not this
            // one ends up false.
            MasterSetDraftingViews
                .ToList()
                .ForEach(vdm => vdm.IsMatchedSearch = false);

            // The match is case-insensitive and finds the text anywhere in the name. For example,
            // "sec" matches "Wall Section". An empty detailName marks every model as matched.
            MasterSetDraftingViews
                .Where(vdm => vdm.ViewDraftingName.ToLower().Contains(detailName.ToLower()) || detailName == "")?
                .ToList()
                .ForEach(vdm => vdm.IsMatchedSearch = true);
        }
        else
        {
            // Each ViewDrafting gets its own model. The list is then ordered by name so that views
            // within a subsort group appear alphabetically.
            var viewDraftingModels = new List<ViewDraftingModel>();
            foreach (ViewDrafting viewDrafting in fromViewDrafting)
            {
                ViewDraftingModel viewDraftingModel = new(viewDrafting);
                viewDraftingModels.Add(viewDraftingModel);
            }

            var orderedViewDraftingModels = viewDraftingModels.OrderBy(s => s.ViewDraftingName);
            MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>(orderedViewDraftingModels.ToList());
        }

        // Groups are rebuilt from every master-set model, not just the matching ones; each model
        // keeps its IsMatchedSearch flag for the view to use, and CheckAll and UncheckAll skip
        // models whose flag is false.
        ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
        // Sort groups are ordered by their ViewSort key, and each group keeps the master set's
        // name order for its members.
        var groups = MasterSetDraftingViews
            .GroupBy(vdm => vdm.ViewSort, (GroupName, DraftingViewSortViews) => new { GroupName, DraftingViewSortViews })
            .OrderBy(a => a.GroupName);

        foreach (var viewDraftingGroup in groups)
        {
            ViewDraftingSortGroup mviewDraftingSortGroup = new(viewDraftingGroup.GroupName);
            // The second level splits each sort group by ViewSubsort, also ordered by key.
            var groupSubsorts = viewDraftingGroup.DraftingViewSortViews
                .GroupBy(vdm => vdm.ViewSubsort, (GroupName, DraftingViewSubsortViews) => new { GroupName, DraftingViewSubsortViews })
                .OrderBy(a => a.GroupName);
            foreach (var viewDraftingSubsortGroup in groupSubsorts)
            {
                ViewDraftingSubsortGroup mviewDraftingSubsortGroup = new(viewDraftingSubsortGroup.GroupName);
                foreach (var viewDrafting in viewDraftingSubsortGroup.DraftingViewSubsortViews)
                {
                    mviewDraftingSubsortGroup.DraftingViews.Add(viewDrafting);
                    // The group objects are new on every refresh, so this back reference is
                    // reassigned each time to point at the current subsort group.
                    viewDrafting.ViewDraftingSubsortGroup = mviewDraftingSubsortGroup;
                }

                mviewDraftingSortGroup.ViewDraftingSubsorts.Add(mviewDraftingSubsortGroup);
            }

            ViewDraftingGroups.Add(mviewDraftingSortGroup);
        }
    }
    #endregion

    #region ICommands & Actions
    /// <summary>
    /// Like the other commands here, its CanExecute always returns true, so the bound control is
    /// never disabled.
    /// </summary>
    public ICommand SearchCommand => new RelayCommand(a => SearchCommand_Execute(), SearchCommand_CanExecute);
    private bool SearchCommand_CanExecute(object obj)
    {
        return true;
    }
    private void SearchCommand_Execute()
    {
        Logger.LogDebug($"{nameof(ReplaceViewDraftingViewModel)}.{nameof(SearchCommand_Execute)}");
        // Passes the master set's own views back in. Because the set is already populated, this
        // only re-flags the models with the current SearchDetail and regroups them.
        RefreshViewDraftingGroups(MasterSetDraftingViews.Select(viewDraftingModel => viewDraftingModel.ViewDrafting), SearchDetail);
    }

    public ICommand OkCommand => new RelayCommand(a => OkCommand_Execute(), OkCommand_CanExecute);
    private bool OkCommand_CanExecute(object obj)
    {
        return true;
    }
    private void OkCommand_Execute()
    {
        Logger.LogDebug($"{nameof(ReplaceViewDraftingViewModel)}.{nameof(OkCommand_Execute)}");
        // Filters on IsSelected alone, so models ticked earlier but hidden by the current search
        // are still included.
        SelDraftingViews = new ObservableCollection<ViewDraftingModel>(MasterSetDraftingViews.Where(viewDraftingModel => viewDraftingModel.IsSelected));
        // Set before Close so the flag is already true when the window finishes closing.
        IsNonCloseButtonClicked = true;
        ExtApp.thisApp.ReplaceViewDrafting.Close();
    }

    public ICommand CancelCommand => new RelayCommand(a => CancelCommand_Execute(), CancelCommand_CanExecute);
    private bool CancelCommand_CanExecute(object obj)
    {
        return true;
    }
    private void CancelCommand_Execute()
    {
        Logger.LogDebug($"{nameof(ReplaceViewDraftingViewModel)}.{nameof(CancelCommand_Execute)}");
        // Leaves IsNonCloseButtonClicked false and SelDraftingViews as the empty collection from
        // the constructor.
        ExtApp.thisApp.ReplaceViewDrafting.Close();
    }

    public ICommand CheckAllCommand => new RelayCommand(a => CheckAllCommand_Execute(), a => CheckAllCommand_CanExecute());
    private bool CheckAllCommand_CanExecute()
    {
        return true;
    }
    private void CheckAllCommand_Execute()
    {
        Logger.LogDebug($"{nameof(ReplaceViewDraftingViewModel)}.{nameof(CheckAllCommand_Execute)}");
        foreach (ViewDraftingSortGroup viewDraftingGroup in ViewDraftingGroups)
        {
            foreach (ViewDraftingSubsortGroup viewDraftingSubsort in viewDraftingGroup.ViewDraftingSubsorts)
            {
                foreach (ViewDraftingModel viewDrafting in viewDraftingSubsort.DraftingViews)
                {
                    // Skipping models that are already selected prevents double counting. With
                    // five matched models, two of them ticked, the count rises by three.
                    if (viewDrafting.IsMatchedSearch && !viewDrafting.IsSelected)
                    {
                        viewDrafting.IsSelected = true;
                        SelElemCount++;
                    }
                }
            }
        }
    }

    public ICommand UncheckAllCommand => new RelayCommand(a => UncheckAllCommand_Execute(), a => UncheckAllCommand_CanExecute());
    private bool UncheckAllCommand_CanExecute()
    {
        return true;
    }
    private void UncheckAllCommand_Execute()
    {
        Logger.LogDebug($"{nameof(ReplaceViewDraftingViewModel)}.{nameof(UncheckAllCommand_Execute)}");
        foreach (ViewDraftingSortGroup viewDraftingGroup in ViewDraftingGroups)
        {
            foreach (ViewDraftingSubsortGroup viewDraftingSubsort in viewDraftingGroup.ViewDraftingSubsorts)
            {
                foreach (ViewDraftingModel viewDrafting in viewDraftingSubsort.DraftingViews)
                {
                    if (viewDrafting.IsMatchedSearch && viewDrafting.IsSelected)
                    {
                        viewDrafting.IsSelected = false;
                        // The guard keeps the count from going below zero if a model was selected
                        // without the count being raised.
                        if (SelElemCount > 0)
                        {
                            SelElemCount--;
                        }
                    }
                }
            }
        }
    }

    public ICommand ExpandAllDetailsCommand => new RelayCommand(a => ExpandAllDetailsCommand_Execute(), a => ExpandAllDetailsCommand_CanExecute());
    private bool ExpandAllDetailsCommand_CanExecute()
    {
        return true;
    }
    private void ExpandAllDetailsCommand_Execute()
    {
        Logger.LogDebug($"{nameof(ReplaceViewDraftingViewModel)}.{nameof(ExpandAllDetailsCommand_Execute)}");
        // Unlike check-all, expanding ignores the search flag and opens every sort group, subsort
        // group and model.
        foreach (ViewDraftingSortGroup viewDraftingGroup in ViewDraftingGroups)
        {
            viewDraftingGroup.IsExpanded = true;
            foreach (ViewDraftingSubsortGroup viewDraftingSubsort in viewDraftingGroup.ViewDraftingSubsorts)
            {
                viewDraftingSubsort.IsExpanded = true;
                foreach (ViewDraftingModel viewDrafting in viewDraftingSubsort.DraftingViews)
                {
                    viewDrafting.IsExpanded = true;
                }
            }
        }
    }

    public ICommand CollapseAllDetailsCommand => new RelayCommand(a => CollapseAllDetailsCommand_Execute(), a => CollapseAllDetailsCommand_CanExecute());
    private bool CollapseAllDetailsCommand_CanExecute()
    {
        return true;
    }
    private void CollapseAllDetailsCommand_Execute()
    {
        Logger.LogDebug($"{nameof(ReplaceViewDraftingViewModel)}.{nameof(CollapseAllDetailsCommand_Execute)}");
        // Mirrors the expand command, closing all three levels regardless of search matches.
        foreach (ViewDraftingSortGroup viewDraftingGroup in ViewDraftingGroups)
        {
            viewDraftingGroup.IsExpanded = false;
            foreach (ViewDraftingSubsortGroup viewDraftingSubsort in viewDraftingGroup.ViewDraftingSubsorts)
            {
                viewDraftingSubsort.IsExpanded = false;
                foreach (ViewDraftingModel viewDrafting in viewDraftingSubsort.DraftingViews)
                {
                    viewDrafting.IsExpanded = false;
                }
            }
        }
    }
    #endregion

    /// <summary>
    /// The three collections must exist before the refresh, because it reads
    /// MasterSetDraftingViews.Count. The empty master set makes it build models from
    /// fromViewDrafting. SearchDetail is set to an empty string afterwards so a search starts from
    /// a non-null value.
    /// </summary>
    public ReplaceViewDraftingViewModel(IEnumerable<ViewDrafting> fromViewDrafting)
    {
        ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
        MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>();
        SelDraftingViews = new ObservableCollection<ViewDraftingModel>();

        RefreshViewDraftingGroups(fromViewDrafting);
        SearchDetail = "";
    }
}
