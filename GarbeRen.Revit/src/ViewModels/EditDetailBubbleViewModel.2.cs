/*
 * A WPF view model that links detail bubble annotation symbols in the active document to drafting
 * views from a reference project. On construction it gathers the bubbles, either from the current
 * selection or by prompting the user, and loads the reference project's drafting views into a flat
 * list and a two-level tree grouped by sort and then subsort. The user picks a drafting view
 * (SelDetail), and AssignDetailToBubbles then writes its name into each bubble's "DetailID"
 * parameter inside a single Revit transaction. In modeless use, commands store a request on the
 * handler and raise the external event. In modal use, the Save and Close commands receive the
 * Window and set its DialogResult instead.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.ViewModels
{
    public class EditDetailBubbleViewModel : DependencyObject
    {
        #region ========== DEPENDENCY PROPERTIES ==========

        /// <summary>
        /// Set only by SaveCommand_CanExecute, which shows a prompt while no detail is chosen and
        /// clears it once SelDetail is set.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditDetailBubbleViewModel));

        public string ErrorMessage
        {
            get { return Conversions.ToString(GetValue(ErrorMessageProperty)); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        /// <summary>
        /// Set to true just before an external event is raised; nothing in this class sets it back
        /// to false.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditDetailBubbleViewModel));

        public bool WaitingForRevit
        {
            get { return Conversions.ToBoolean(GetValue(WaitingForRevitProperty)); }
            set { SetValue(WaitingForRevitProperty, value); }
        }

        /// <summary>
        /// Mirrors SelBubbles.Count only when SelBubbles is replaced through its CLR setter. Adding
        /// items to the existing collection does not update this count.
        /// </summary>
        public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register("SelElemCount", typeof(int), typeof(EditDetailBubbleViewModel));

        public int SelElemCount
        {
            get { return Conversions.ToInteger(GetValue(SelElemCountProperty)); }
            set { SetValue(SelElemCountProperty, value); }
        }

        public static readonly DependencyProperty SelBubblesProperty = DependencyProperty.Register("SelBubbles", typeof(ObservableCollection<AnnotationSymbol>), typeof(EditDetailBubbleViewModel));

        public ObservableCollection<AnnotationSymbol> SelBubbles
        {
            get { return (ObservableCollection<AnnotationSymbol>)GetValue(SelBubblesProperty); }
            // The count is refreshed only here, so code must assign a new collection rather than
            // edit the current one. WPF bindings that write the dependency property directly skip
            // this setter.
            set
            {
                SetValue(SelBubblesProperty, value);
                SelElemCount = SelBubbles.Count;
            }
        }

        /// <summary>
        /// The grouped tree (sort group, then subsort group, then views) that
        /// RefreshViewDraftingGroups rebuilds from MasterSetDraftingViews.
        /// </summary>
        public static readonly DependencyProperty ViewDraftingGroupsProperty = DependencyProperty.Register("ViewDraftingGroups", typeof(ObservableCollection<ViewDraftingSortGroup>), typeof(EditDetailBubbleViewModel));
        public ObservableCollection<ViewDraftingSortGroup> ViewDraftingGroups
        {
            get { return (ObservableCollection<ViewDraftingSortGroup>)GetValue(ViewDraftingGroupsProperty); }
            set { SetValue(ViewDraftingGroupsProperty, value); }
        }

        /// <summary>
        /// The flat list of candidate drafting views. It is replaced as a whole on each refresh and
        /// is the only input the grouping uses.
        /// </summary>
        public static readonly DependencyProperty MasterSetDraftingViewsProperty = DependencyProperty.Register("MasterSetDraftingViews", typeof(ObservableCollection<ViewDraftingModel>), typeof(EditDetailBubbleViewModel));

        public ObservableCollection<ViewDraftingModel> MasterSetDraftingViews
        {
            get { return (ObservableCollection<ViewDraftingModel>)GetValue(MasterSetDraftingViewsProperty); }
            set { SetValue(MasterSetDraftingViewsProperty, value); }
        }


        /// <summary>
        /// Filter text that the Refresh and Search commands pass to RefreshViewDraftingGroups.
        /// </summary>
        public static readonly DependencyProperty SearchDetailProperty = DependencyProperty.Register("SearchDetail", typeof(string), typeof(EditDetailBubbleViewModel));

        public string SearchDetail
        {
            get { return Conversions.ToString(GetValue(SearchDetailProperty)); }
            set { SetValue(SearchDetailProperty, value); }
        }

        /// <summary>
        /// The drafting view whose name AssignDetailToBubbles writes to the bubbles. While it is
        /// null, Save is disabled.
        /// </summary>
        public static readonly DependencyProperty SelDetailProperty = DependencyProperty.Register("SelDetail", typeof(ViewDraftingModel), typeof(EditDetailBubbleViewModel));

        public ViewDraftingModel SelDetail
        {
            get { return (ViewDraftingModel)GetValue(SelDetailProperty); }
            set { SetValue(SelDetailProperty, value); }
        }

        public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditDetailBubbleViewModel));
        public bool IsModalDialog
        {
            get { return Conversions.ToBoolean(GetValue(IsModalDialogProperty)); }
            set { SetValue(IsModalDialogProperty, value); }
        }

        #endregion

        #region ========== FIELDS ==========

        private Document activeDoc;
        /// <summary>
        /// The value from GarbeRenDefaults.GetGarbeRenXML for this document. It is passed to
        /// DetailSettingTools to find and validate the reference project.
        /// </summary>
        private string lspecFile;
        /// <summary>
        /// Handler and event are assigned only by the first constructor. The commands set
        /// m_Handler.request before m_ExEvent.Raise so the handler sees which action to run.
        /// </summary>
        public EditDetailBubbleHandler m_Handler;
        public ExternalEvent m_ExEvent;

        #endregion

        #region ========== CONSTRUCTORS ==========

        /// <summary>
        /// The modeless constructor by default. When isModelDialog is false, the preselection is
        /// read from the active view; when true, the whole document selection is used.
        /// </summary>
        public EditDetailBubbleViewModel(Document activeDoc, EditDetailBubbleHandler handler, ExternalEvent exEvent, bool isModelDialog = false)
        {
            this.activeDoc = activeDoc;
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.activeDoc);
            IsModalDialog = isModelDialog;
            m_Handler = handler;
            m_ExEvent = exEvent;
            // SelBubbles is created before the selection step because that step returns early on
            // an empty selection. This leaves an empty collection, not null, for
            // AssignDetailToBubbles to test.
            SelBubbles = new ObservableCollection<AnnotationSymbol>();
            SetSelBubblesPropertyUsingSelection(false, !isModelDialog);
            ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
            MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>();
            // An empty search string loads every non-template drafting view from the reference
            // project.
            RefreshViewDraftingGroups("");
        }

        /// <summary>
        /// Modal variant with no handler or external event. Because IsModalDialog is true, the
        /// preselection comes from the whole selection, not the active view.
        /// </summary>
        public EditDetailBubbleViewModel(Document activeDoc)
        {
            this.activeDoc = activeDoc;
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.activeDoc);
            IsModalDialog = true;
            SelBubbles = new ObservableCollection<AnnotationSymbol>();
            SetSelBubblesPropertyUsingSelection(false, !IsModalDialog);
            ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
            MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>();
            RefreshViewDraftingGroups("");
        }

        /// <summary>
        /// Builds only the drafting-view tree from the supplied details and skips bubble selection.
        /// A non-null sourceLink replaces the reference project stored in the settings.
        /// </summary>
        public EditDetailBubbleViewModel(Document activeDoc, List<ViewDraftingModel> details, RevitLinkModel sourceLink = null)
        {
            this.activeDoc = activeDoc;
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.activeDoc);
            ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
            RefreshViewDraftingGroups("", details, sourceLink);
        }

        #endregion

        #region ========== METHODS ==========

        /// <summary>
        /// Does nothing without a chosen detail and at least one bubble. Each bubble is written on
        /// its own, so a bubble whose LookupParameter returns null or whose Set throws is logged
        /// and skipped while the rest are still updated.
        /// </summary>
        public void AssignDetailToBubbles()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditDetailBubbleViewModel), nameof(AssignDetailToBubbles)));
            if (SelDetail is null || !SelBubbles.Any()) return;

            using (Transaction trans = new Transaction(activeDoc, "Assign Detail To Bubbles"))
            {
                trans.Start();
                foreach (AnnotationSymbol bubble in SelBubbles)
                {
                    try
                    {
                        Parameter param = bubble.LookupParameter("DetailID");
                        param.Set(SelDetail.ViewDraftingName);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }
                // One commit for all bubbles, so the whole assignment is a single undo step in
                // Revit.
                trans.Commit();
            }
        }

        /// <summary>
        /// When isIgnoreStartupSelection is true, the preselection is skipped and the user is
        /// prompted at once. If both the preselection and the prompt yield nothing, SelBubbles is
        /// left as it was.
        /// </summary>
        public void SetSelBubblesPropertyUsingSelection(bool isIgnoreStartupSelection = false, bool fromActiveView = true)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditDetailBubbleViewModel), nameof(SetSelBubblesPropertyUsingSelection)));
            UIDocument uidoc = new UIDocument(activeDoc);
            List<Element> selElems = new List<Element>();

            // Check for preselection but remove any elements that are not Detail Bubbles
            if (isIgnoreStartupSelection == false)
            {
                if (fromActiveView == true)
                {
                    selElems = ProjectTools.GetSelectionFromActiveView(uidoc, BuiltInCategory.INVALID);
                }
                else
                {
                    selElems = ProjectTools.GetSelection(uidoc);
                }
            }
            // Iterates over a copy because removing from the list while enumerating that same list
            // would throw.
            foreach (Element elem in selElems.ToList())
            {
                // Only annotation symbols whose name is exactly "DetailBubble(GarbeRen)" are kept.
                // The null check comes first because some elements have no category.
                if (elem.Category is null || elem.Category.Id.Value != (int)BuiltInCategory.OST_AnnotationSymbols || (elem.Name != "DetailBubble(GarbeRen)"))
                    selElems.Remove(elem);
            }


            // If no preselection, activate UserInput to select bubbles
            if (selElems.Count < 1) selElems = UserInput.SelectElems(uidoc, new SelDetailBubbleFilter(), "Select Detail Bubble(s) to Assign Details from Reference Project");
            // Covers both an empty selection and a null result from UserInput.SelectElems.
            if (selElems == null || selElems.Count < 1) return;
            // Assigned through the setter so that SelElemCount follows the new count.
            SelBubbles = new ObservableCollection<AnnotationSymbol>(selElems.Cast<AnnotationSymbol>());
        }

        /// <summary>
        /// Resolves the reference document, builds MasterSetDraftingViews, then regroups it into
        /// ViewDraftingGroups.
        /// </summary>
        public void RefreshViewDraftingGroups(string detailName = "", List<ViewDraftingModel> details = null, RevitLinkModel sourceLink = null)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditDetailBubbleViewModel), nameof(RefreshViewDraftingGroups)));

            // Source Link
            RevitLinkModel reflink = sourceLink;
            if (reflink is null)
                reflink = DetailSettingTools.GetSelReferenceProject(activeDoc, lspecFile);

            Document refDoc = ProjectTools.GetDocumentFromRevitLink(activeDoc, reflink);
            // If the link cannot be resolved to a document, both the list and the tree keep their
            // previous contents.
            if (refDoc is null) return;

            // Details
            if (details is null)
            {
                // Collect Details from RefLink Document
                List<ViewDraftingModel> viewDraftingsRef = new List<ViewDraftingModel>();
                var viewDraftCollector = new FilteredElementCollector(refDoc);
                viewDraftCollector.OfClass(typeof(ViewDrafting));
                foreach (ViewDrafting view in viewDraftCollector)
                {
                    // View templates are not real details, so they are never offered.
                    if (view.IsTemplate) continue;
                    ViewDraftingModel newView = new ViewDraftingModel(view);
                    bool include = false;
                    // Matching is a case-insensitive substring test. For example, "wall" matches a
                    // view named "Exterior WALL Section", and an empty or null filter matches
                    // every view.
                    if (string.IsNullOrEmpty(detailName)) include = true;
                    else if (newView.ViewDraftingName.ToLower().Contains(detailName.ToLower())) include = true;
                    if (include) viewDraftingsRef.Add(newView);
                }

                // Add Collected Details to MasterSetDraftingViews
                var orderedViews = viewDraftingsRef.OrderBy(s => s.ViewDraftingName);
                // Collected views are sorted by name. Supplied details in the else branch are used
                // as given, without filtering or sorting.
                MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>(orderedViews.ToList());
            }
            else
            {
                // Add Even Given Details to MasterSetDraftingViews
                MasterSetDraftingViews = new ObservableCollection<ViewDraftingModel>(details);
            }

            // Create Sort, SubSort Groupings
            ViewDraftingGroups = new ObservableCollection<ViewDraftingSortGroup>();
            // GroupBy keeps the source order inside each group. So views collected from the
            // document stay name-sorted within each subsort, while the groups themselves are
            // ordered by their key.
            var grouped = MasterSetDraftingViews
                .GroupBy(vdm => vdm.ViewSort, (GroupName, a) => new { GroupName, DraftingViewSortViews = a, })
                .OrderBy(a => a.GroupName);

            // Create Sort Groups
            foreach (var viewSortGroup in grouped)
            {
                ViewDraftingSortGroup sortGroup = new ViewDraftingSortGroup(viewSortGroup.GroupName);

                // Create SubSort Groups
                var subGrouped = viewSortGroup.DraftingViewSortViews
                    .GroupBy(vdm => vdm.ViewSubsort, (GroupName, a) => new { GroupName, DraftingViewSubsortViews = a, })
                    .OrderBy(a => a.GroupName);
                foreach (var viewSubsortGroup in subGrouped)
                {
                    // Subsort groups are rebuilt on every refresh, so views must be attached to
                    // these new objects.
                    ViewDraftingSubsortGroup subsortGroup = new ViewDraftingSubsortGroup(viewSubsortGroup.GroupName);

                    // Add Details to SubSort Group
                    foreach (ViewDraftingModel view in viewSubsortGroup.DraftingViewSubsortViews)
                    {
                        subsortGroup.DraftingViews.Add(view);
                        // Each view keeps a back-reference to the subsort group that now contains
                        // it.
                        view.ViewDraftingSubsortGroup = subsortGroup;
                    }

                    sortGroup.ViewDraftingSubsorts.Add(subsortGroup);
                }

                ViewDraftingGroups.Add(sortGroup);
            }
        }

        #endregion

        #region ========== ICOMMANDS ==========

        // Select
        public System.Windows.Input.ICommand SelectCommand
        {
            // Every read returns a new RelayCommand; the same is true of the other command
            // properties.
            get { return new RelayCommand(a0 => SelectCommand_Execute(), SelectCommand_CanExecute); }
        }

        private bool SelectCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Only queues a request. The bubble picking happens later, when Revit calls the handler
        /// through the external event.
        /// </summary>
        private void SelectCommand_Execute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditDetailBubbleViewModel), nameof(SelectCommand_Execute)));
            WaitingForRevit = true;
            m_Handler.request = EditDetailBubbleRequest.PickAnotherBubble;
            m_ExEvent.Raise();
        }

        // Save
        public System.Windows.Input.ICommand SaveCommand
        {
            get { return new RelayCommand(SaveCommand_Execute, SaveCommand_CanExecute); }
        }

        /// <summary>
        /// Has a side effect: each time WPF re-checks CanExecute, ErrorMessage is updated to match
        /// SelDetail.
        /// </summary>
        private bool SaveCommand_CanExecute(object obj)
        {
            if (SelDetail is null)
            {
                ErrorMessage = "Please select a Detail.";
                return false;
            }
            else
            {
                ErrorMessage = "";
                return true;
            }
        }

        /// <summary>
        /// Checks the reference project settings before anything else and shows an error box if
        /// they fail.
        /// </summary>
        private void SaveCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditDetailBubbleViewModel), nameof(SaveCommand_Execute)));

            if (!DetailSettingTools.IsSelReferenceProjectGood(activeDoc, lspecFile))
            {
                MessageBox.Show("Please check Detail Settings.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // A null parameter means modeless use, so the save is queued for the handler.
            // Otherwise the parameter is treated as the dialog window.
            if (obj is null)
            {
                WaitingForRevit = true;
                m_Handler.request = EditDetailBubbleRequest.Save;
                m_ExEvent.Raise();
            }
            else
            {
                Window window = obj as Window;
                // Setting DialogResult closes a window opened with ShowDialog and returns true to
                // its caller.
                window.DialogResult = true;
            }
        }

        // Close
        public System.Windows.Input.ICommand CloseCommand
        {
            get { return new RelayCommand(CloseCommand_Execute, CloseCommand_CanExecute); }
        }

        private bool CloseCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Follows the same split as Save, but does not check the settings and does not set
        /// WaitingForRevit.
        /// </summary>
        private void CloseCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditDetailBubbleViewModel), nameof(CloseCommand_Execute)));
            if (obj is null)
            {
                m_Handler.request = EditDetailBubbleRequest.Close;
                m_ExEvent.Raise();
            }
            else
            {
                Window window = obj as Window;
                // A false DialogResult closes the modal window and tells the caller nothing was
                // saved.
                window.DialogResult = false;
            }
        }

        // ExpandAllDetailsCommand
        public System.Windows.Input.ICommand ExpandAllDetailsCommand
        {
            get { return new RelayCommand(a0 => ExpandAllDetailsCommand_Execute(), a0 => ExpandAllDetailsCommand_CanExecute()); }
        }

        private bool ExpandAllDetailsCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// Expands every level of the tree: sort groups, subsort groups, and each drafting view.
        /// </summary>
        private void ExpandAllDetailsCommand_Execute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditDetailBubbleViewModel), nameof(ExpandAllDetailsCommand_Execute)));
            foreach (ViewDraftingSortGroup sortGroup in ViewDraftingGroups)
            {
                sortGroup.IsExpanded = true;
                foreach (ViewDraftingSubsortGroup subSortGroup in sortGroup.ViewDraftingSubsorts)
                {
                    subSortGroup.IsExpanded = true;
                    foreach (ViewDraftingModel view in subSortGroup.DraftingViews)
                    {
                        view.IsExpanded = true;
                    }
                }
            }
        }

        // CollapseAllDetailsCommand
        public System.Windows.Input.ICommand CollapseAllDetailsCommand
        {
            get { return new RelayCommand(a0 => CollapseAllDetailsCommand_Execute(), a0 => CollapseAllDetailsCommand_CanExecute()); }
        }

        private bool CollapseAllDetailsCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// The exact inverse of ExpandAll: every level is collapsed.
        /// </summary>
        private void CollapseAllDetailsCommand_Execute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditDetailBubbleViewModel), nameof(CollapseAllDetailsCommand_Execute)));
            foreach (ViewDraftingSortGroup sortGroup in ViewDraftingGroups)
            {
                sortGroup.IsExpanded = false;
                foreach (ViewDraftingSubsortGroup subSortGroup in sortGroup.ViewDraftingSubsorts)
                {
                    subSortGroup.IsExpanded = false;
                    foreach (ViewDraftingModel view in subSortGroup.DraftingViews)
                    {
                        view.IsExpanded = false;
                    }
                }
            }
        }

        // RefreshDetailsCommand
        public System.Windows.Input.ICommand RefreshDetailsCommand
        {
            get { return new RelayCommand(RefreshDetailsCommand_Execute, RefreshDetailsCommand_CanExecute); }
        }

        /// <summary>
        /// Refresh is enabled only while the selected reference project passes the settings check.
        /// </summary>
        private bool RefreshDetailsCommand_CanExecute(object obj)
        {
            if (!DetailSettingTools.IsSelReferenceProjectGood(activeDoc, lspecFile)) return false;
            return true;
        }

        private void RefreshDetailsCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditDetailBubbleViewModel), nameof(RefreshDetailsCommand_Execute)));
            // No details list is passed, so views are always reloaded from the reference document.
            // This replaces any list given to the third constructor.
            RefreshViewDraftingGroups(SearchDetail);
        }

        // SearchCommand
        public System.Windows.Input.ICommand SearchCommand
        {
            get { return new RelayCommand(a0 => SearchCommand_Execute(), SearchCommand_CanExecute); }
        }

        private bool SearchCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SearchCommand_Execute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EditDetailBubbleViewModel), nameof(SearchCommand_Execute)));
            // Runs the same reload as Refresh, but without the settings check in CanExecute.
            RefreshViewDraftingGroups(SearchDetail);
        }

        #endregion
    }
}
