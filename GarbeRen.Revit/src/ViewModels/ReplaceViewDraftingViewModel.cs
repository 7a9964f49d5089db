/*
 * Backs a dialog for picking drafting views, using WPF dependency properties and commands. The
 * constructor wraps each supplied view in a model and sorts them by name into
 * MasterSetDraftingViews, and RefreshViewDraftingGroups rebuilds a two-level tree from that set:
 * ViewSort groups, then ViewSubsort groups, then the views. Searching does not rebuild the master
 * set; it only sets IsMatchedSearch on each model, and the check-all and uncheck-all commands act
 * only on matched views. On OK the selected models are copied to SelDraftingViews and
 * IsNonCloseButtonClicked is set, so code reading them after the dialog closes can tell OK from
 * Cancel.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System.Windows;
using System.Windows.Input;

namespace GarbeRen.Revit.ViewModels
{
    public class ReplaceViewDraftingViewModel : DependencyObject
    {
        //---------------------------
        // PROPERTIES
        //---------------------------
        bool _IsNonCloseButtonClicked = new bool();
        public bool IsNonCloseButtonClicked
        {
            get { return _IsNonCloseButtonClicked; }
            set { _IsNonCloseButtonClicked = value; }
        }

        /// <summary>
        /// Registered without metadata, so the count starts at 0. CheckAll and UncheckAll change it
        /// by one for each view whose IsSelected they actually flip.
        /// </summary>
        public static readonly DependencyProperty SelElemCountProperty =
            DependencyProperty.Register("SelElemCount", typeof(int),
            typeof(ReplaceViewDraftingViewModel));
        public int SelElemCount
        {
            get
            {
                return (int)GetValue(SelElemCountProperty);
            }
            set
            {
                SetValue(SelElemCountProperty, value);
            }
        }

        public static readonly DependencyProperty ViewDraftingGroupsProperty =
            DependencyProperty.Register("ViewDraftingGroups", typeof(ObservableCollection<ViewDraftingSortGroup>),
            typeof(ReplaceViewDraftingViewModel));
        public ObservableCollection<ViewDraftingSortGroup> ViewDraftingGroups
        {
            get { return (ObservableCollection<ViewDraftingSortGroup>)GetValue(ViewDraftingGroupsProperty); }
            set { SetValue(ViewDraftingGroupsProperty, value); }
        }

        /// <summary>
        /// Holds every model across searches; later refreshes reuse these objects, so IsSelected
        /// and IsExpanded on each view survive a new search.
        /// </summary>
        public static readonly DependencyProperty MasterSetDraftingViewsProperty =
            DependencyProperty.Register("MasterSetDraftingViews", typeof(ObservableCollection<ViewDraftingModel>),
            typeof(ReplaceViewDraftingViewModel));
        public ObservableCollection<ViewDraftingModel> MasterSetDraftingViews
        {
            get { return (ObservableCollection<ViewDraftingModel>)GetValue(MasterSetDraftingViewsProperty); }
            set { SetValue(MasterSetDraftingViewsProperty, value); }
        }

        public static readonly DependencyProperty SearchDetailProperty =
            DependencyProperty.Register("SearchDetail", typeof(string),
            typeof(ReplaceViewDraftingViewModel));
        public string SearchDetail
        {
            get
            {
                return (string)GetValue(SearchDetailProperty);
            }
            set
            {
                SetValue(SearchDetailProperty, value);
            }
        }

        /// <summary>
        /// Filled only by OkCommand. It stays the empty collection from the constructor if the
        /// dialog is cancelled.
        /// </summary>
        public static readonly DependencyProperty SelDraftingViewsProperty =
            DependencyProperty.Register("SelDraftingViews", typeof(ObservableCollection<ViewDraftingModel>),
            typeof(ReplaceViewDraftingViewModel));
        public ObservableCollection<ViewDraftingModel> SelDraftingViews
        {
            get { return (ObservableCollection<ViewDraftingModel>)GetValue(SelDraftingViewsProperty); }
            set { SetValue(SelDraftingViewsProperty, value); }
        }
        //---------------------------
        // METHODS
        //---------------------------
        public void RefreshViewDraftingGroups(IEnumerable<ViewDrafting> fromViewDrafting, string detailName = "")
        {

            Logger.LogDebug(nameof(ReplaceViewDraftingViewModel) + "." + nameof(RefreshViewDraftingGroups));
            // When the master set already has models, fromViewDrafting is not read at all and the
            // search only re-flags the existing models. The master set is built from
            // fromViewDrafting only while it is empty, which is the case on the constructor's
            // call.
            if (MasterSetDraftingViews.Count > 0)
            {
                // Every flag is cleared first, so a view matched by an earlier search does not
                // stay matched after a narrower one.
                var masterSetDraftingViews = MasterSetDraftingViews.ToList();
                masterSetDraftingViews.ForEach(delegate(ViewDraftingModel vdm)
                {
                    vdm.IsMatchedSearch = false;
                });
                // set matchedSearch for detail names
                var foundDraftingViews = MasterSetDraftingViews
                                                                     .Where(vdm => (vdm.ViewDraftingName.ToLower().Contains(detailName.ToLower()) || detailName == ""));
                if (foundDraftingViews != null)
                {
                    var foundDraftingViewsSetMatchedsearch = foundDraftingViews.ToList();
                    foundDraftingViewsSetMatchedsearch.ForEach(delegate(ViewDraftingModel vdm)
                    {
                        vdm.IsMatchedSearch = true;
                    });
                }
            }
            else
            {
                List<ViewDraftingModel> ss = new List<ViewDraftingModel>();
                foreach (ViewDrafting viewDrafting in fromViewDrafting)
                {
                    ViewDraftingModel viewDraftingModel = new ViewDraftingModel(viewDrafting);
                    ss.Add(viewDraftingModel);
                }
                // Sorting by name here fixes the order inside each subsort group, because the
                // grouping below keeps the order of the master set.
                var ssSorted = ss.OrderBy(s => s.ViewDraftingName);
                MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>(ssSorted.ToList());
            }
            // New group objects replace the old ones on every refresh, so expansion state set on
            // the previous groups does not carry over. All views are placed in the tree, matched
            // or not; only IsMatchedSearch tells them apart.
            ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
            var query = from viewDraftingModel in MasterSetDraftingViews       // Sort
                        group viewDraftingModel by viewDraftingModel.ViewSort into viewDrafting
                        select new { GroupName = viewDrafting.Key, DraftingViewSortViews = viewDrafting };
            // Sort groups are ordered by their ViewSort key, and the subsort groups inside each
            // are ordered by their ViewSubsort key.
            var viewDraftingGroups = query.OrderBy(a => a.GroupName);
            foreach (var viewDrafting in viewDraftingGroups)                   // Subsort
            {
                ViewDraftingSortGroup viewDraftingSortGroup = new ViewDraftingSortGroup(viewDrafting.GroupName);
                var groupSubsortQuery = from viewDraftingModel in viewDrafting.DraftingViewSortViews
                                        group viewDraftingModel by viewDraftingModel.ViewSubsort into viewDraftingSubsortViews
                                        select new { GroupName = viewDraftingSubsortViews.Key, DraftingViewSubsortViews = viewDraftingSubsortViews };
                var viewDraftingSubsortGroups = groupSubsortQuery.OrderBy(a => a.GroupName);
                foreach (var viewDraftingSubsortViews in viewDraftingSubsortGroups)
                {
                    ViewDraftingSubsortGroup viewDraftingSubsortGroup = new ViewDraftingSubsortGroup(viewDraftingSubsortViews.GroupName);
                    foreach (var viewDraftingView in viewDraftingSubsortViews.DraftingViewSubsortViews)
                    {
                        viewDraftingSubsortGroup.DraftingViews.Add(viewDraftingView);
                        // Gives each view a link back to the subsort group that now holds it; it
                        // is reassigned to the new group on every refresh.
                        viewDraftingView.ViewDraftingSubsortGroup = viewDraftingSubsortGroup;
                    }
                    viewDraftingSortGroup.ViewDraftingSubsorts.Add(viewDraftingSubsortGroup);
                }
                ViewDraftingGroups.Add(viewDraftingSortGroup);
            }

        }

        //---------------------------
        // SearchCommand
        public ICommand SearchCommand
        {
            get
            {
                // Each read of the property builds a new RelayCommand, and its can-execute check
                // always returns true.
                return new RelayCommand(o => SearchCommand_Execute(), o => SearchCommand_CanExecute(o));
            }
        }
        private bool SearchCommand_CanExecute(object obj)
        {
            return true;
        }
        private void SearchCommand_Execute()
        {
            Logger.LogDebug(nameof(ReplaceViewDraftingViewModel) + "." + nameof(SearchCommand_Execute));

            // The views passed here only matter when the master set is empty; otherwise the
            // refresh re-flags the existing models using the current SearchDetail text.
            RefreshViewDraftingGroups(MasterSetDraftingViews.Select(viewDraftingModel => viewDraftingModel.ViewDrafting), SearchDetail);

        }

        //---------------------------
        // OkCommand
        public ICommand OkCommand
        {
            get
            {
                return new RelayCommand(o => OkCommand_Execute(), o => OkCommand_CanExecute(o));
            }
        }
        private bool OkCommand_CanExecute(object obj)
        {
            return true;
        }
        private void OkCommand_Execute()
        {
            Logger.LogDebug(nameof(ReplaceViewDraftingViewModel) + "." + nameof(OkCommand_Execute));

            // Takes every selected model in the master set, including views hidden by the current
            // search, not just the matched ones.
            SelDraftingViews = new ObservableCollection<ViewDraftingModel>(MasterSetDraftingViews.Where(viewDraftingModel => viewDraftingModel.IsSelected));
            // Set before Close so that code waiting on the dialog sees true by the time the window
            // has closed.
            IsNonCloseButtonClicked = true;
            ExtApp.thisApp.ReplaceViewDrafting.Close();

        }

        //---------------------------
        // CancelCommand
        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(o => CancelCommand_Execute(), o => CancelCommand_CanExecute(o));
            }
        }
        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }
        private void CancelCommand_Execute()
        {
            Logger.LogDebug(nameof(ReplaceViewDraftingViewModel) + "." + nameof(CancelCommand_Execute));
            // Leaves IsNonCloseButtonClicked and SelDraftingViews as they were, which is how an
            // outside caller tells a cancel apart from OK.
            ExtApp.thisApp.ReplaceViewDrafting.Close();

        }

        //---------------------------
        // CheckAllCommand
        public ICommand CheckAllCommand
        {
            get
            {
                return new RelayCommand(o => CheckAllCommand_Execute(), o => CheckAllCommand_CanExecute());
            }
        }
        private bool CheckAllCommand_CanExecute()
        {
            return true;
        }
        private void CheckAllCommand_Execute()
        {
            Logger.LogDebug(nameof(ReplaceViewDraftingViewModel) + "." + nameof(CheckAllCommand_Execute));
            foreach (var viewDraftingSortGroup in ViewDraftingGroups)
            {
                foreach (var viewDraftingSubsortGroup in viewDraftingSortGroup.ViewDraftingSubsorts)
                {
                    foreach (var viewDraftingView in viewDraftingSubsortGroup.DraftingViews)
                    {
                        // Only matched views that are not yet selected are changed, so the count
                        // rises once per view. For example, with 5 matched views of which 2 are
                        // already selected, 3 views change and SelElemCount goes up by 3.
                        if (viewDraftingView.IsMatchedSearch == true && viewDraftingView.IsSelected != true)
                        {
                            viewDraftingView.IsSelected = true;
                            SelElemCount++;
                        }
                    }
                }
            }

        }

        //---------------------------
        // UncheckAllCommand
        public ICommand UncheckAllCommand
        {
            get
            {
                return new RelayCommand(o => UncheckAllCommand_Execute(), o => UncheckAllCommand_CanExecute());
            }
        }
        private bool UncheckAllCommand_CanExecute()
        {
            return true;
        }
        private void UncheckAllCommand_Execute()
        {
            Logger.LogDebug(nameof(ReplaceViewDraftingViewModel) + "." + nameof(UncheckAllCommand_Execute));
            foreach (var viewDraftingSortGroup in ViewDraftingGroups)
            {
                foreach (var viewDraftingSubsortGroup in viewDraftingSortGroup.ViewDraftingSubsorts)
                {
                    foreach (var viewDraftingView in viewDraftingSubsortGroup.DraftingViews)
                    {
                        // Only matched views that are selected are cleared, so views hidden by the
                        // search keep their selection.
                        if (viewDraftingView.IsMatchedSearch == true && viewDraftingView.IsSelected == true)
                        {
                            viewDraftingView.IsSelected = false;
                            // The count is never taken below zero, even if it has fallen out of
                            // step with the actual selection.
                            if (SelElemCount > 0)
                                SelElemCount--;
                        }
                    }
                }
            }

        }

        //---------------------------
        // ExpandAllDetailsCommand
        public ICommand ExpandAllDetailsCommand
        {
            get
            {
                return new RelayCommand(o => ExpandAllDetailsCommand_Execute(), o => ExpandAllDetailsCommand_CanExecute());
            }
        }
        private bool ExpandAllDetailsCommand_CanExecute()
        {
            return true;
        }
        private void ExpandAllDetailsCommand_Execute()
        {
            Logger.LogDebug(nameof(ReplaceViewDraftingViewModel) + "." + nameof(ExpandAllDetailsCommand_Execute));
            // Sets every level of the tree (sort groups, subsort groups and views), whether or not
            // a view matches the search.
            foreach (var viewDraftingSortGroup in ViewDraftingGroups)
            {
                viewDraftingSortGroup.IsExpanded = true;
                foreach (var viewDraftingSubsortGroup in viewDraftingSortGroup.ViewDraftingSubsorts)
                {
                    viewDraftingSubsortGroup.IsExpanded = true;
                    foreach (var viewDraftingView in viewDraftingSubsortGroup.DraftingViews)
                    {
                        viewDraftingView.IsExpanded = true;
                    }
                }
            }
        }

        //---------------------------
        // CollapseAllDetailsCommand
        public ICommand CollapseAllDetailsCommand
        {
            get
            {
                return new RelayCommand(o => CollapseAllDetailsCommand_Execute(), o => CollapseAllDetailsCommand_CanExecute());
            }
        }
        private bool CollapseAllDetailsCommand_CanExecute()
        {
            return true;
        }
        private void CollapseAllDetailsCommand_Execute()
        {
            Logger.LogDebug(nameof(ReplaceViewDraftingViewModel) + "." + nameof(CollapseAllDetailsCommand_Execute));
            foreach (var viewDraftingSortGroup in ViewDraftingGroups)
            {
                viewDraftingSortGroup.IsExpanded = false;
                foreach (var viewDraftingSubsortGroup in viewDraftingSortGroup.ViewDraftingSubsorts)
                {
                    viewDraftingSubsortGroup.IsExpanded = false;
                    foreach (var viewDraftingView in viewDraftingSubsortGroup.DraftingViews)
                    {
                        viewDraftingView.IsExpanded = false;
                    }
                }
            }
        }


        //---------------------------
        // CONSTRUCTORS

        public ReplaceViewDraftingViewModel(IEnumerable<ViewDrafting> fromViewDrafting)
        {
            // The collections must exist before RefreshViewDraftingGroups runs, since it reads
            // MasterSetDraftingViews.Count. An empty master set makes that call build the models
            // from fromViewDrafting.
            ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
            MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>();
            SelDraftingViews = new ObservableCollection<ViewDraftingModel>();
            RefreshViewDraftingGroups(fromViewDrafting);
            // Set after the refresh, which has already used its default empty detailName, so every
            // view starts out matched.
            SearchDetail = "";
        }
    }


}
