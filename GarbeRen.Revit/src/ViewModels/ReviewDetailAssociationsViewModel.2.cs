/*
 * Backs a WPF dialog that lists annotation symbols (bubbles) from one Revit document and viewports
 * placed on sheets of another. The user can search, tick, expand, select, show or delete these
 * items. The full input lists sit in MasterBubbles and MasterViewports. The refresh methods filter
 * those lists by the search text, rebuild the grouped trees, and restore check marks from
 * SelBubbles and SelDetails, which survive every rebuild. Commands that need the model only record
 * a request on the handler and raise the external event. SelectElements, ShowElements and
 * RemoveSelElements do the model work directly; nothing in this class calls them.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace GarbeRen.Revit.ViewModels
{
    public class ReviewDetailAssociationsViewModel : DependencyObject
    {
        /// <summary>
        /// Document holding the bubbles. Bubbles are selected, shown and deleted here, and the
        /// views that head bubble groups are looked up here.
        /// </summary>
        Document sourceDoc;
        /// <summary>
        /// Document whose sheets group the viewports; viewport selection, display and deletion
        /// target it. The second constructor falls back to sourceDoc when no destination is given.
        /// </summary>
        Document destinationDoc;
        /// <summary>
        /// Compared with a command parameter to pick the bubble tab. Every other string picks the
        /// detail tab, including the empty string Convert.ToString gives for a null parameter.
        /// </summary>
        string BubbleMark = "Bubble";
        /// <summary>
        /// Set only by the first constructor. Command handlers write request and tabSelection here
        /// before raising m_ExEvent.
        /// </summary>
        public ReviewDetailAssociationsHandler m_Handler;
        /// <summary>
        /// Raised after a request is recorded on m_Handler; stays null when the second constructor
        /// is used.
        /// </summary>
        public ExternalEvent m_ExEvent;

        #region "Dependency properties"

        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(ReviewDetailAssociationsViewModel));

        /// <summary>
        /// Search text for the detail tab, tested by RefreshDetailGroups as a case-insensitive
        /// substring of each viewport's Name.
        /// </summary>
        public static readonly DependencyProperty SearchDetailProperty = DependencyProperty.Register("SearchDetail", typeof(string), typeof(ReviewDetailAssociationsViewModel));

        /// <summary>
        /// Search text for the bubble tab, tested by RefreshBubbleGroups as a case-insensitive
        /// substring of each bubble's DetailId.
        /// </summary>
        public static readonly DependencyProperty SearchBubbleProperty = DependencyProperty.Register("SearchBubble", typeof(string), typeof(ReviewDetailAssociationsViewModel));

        /// <summary>
        /// Bubble tree with one ViewModel per owner view title; a new collection is assigned on
        /// every refresh.
        /// </summary>
        public static readonly DependencyProperty BubbleGroupsProperty =
        DependencyProperty.Register("BubbleGroups", typeof(ObservableCollection<ViewModel>), typeof(ReviewDetailAssociationsViewModel));

        public static readonly DependencyProperty DetailGroupsProperty =
        DependencyProperty.Register("DetailGroups", typeof(ObservableCollection<ViewSheetModel>), typeof(ReviewDetailAssociationsViewModel));

        /// <summary>
        /// Unfiltered bubbles the refreshes start from; searching never changes this list.
        /// </summary>
        public static readonly DependencyProperty MasterBubblesProperty =
        DependencyProperty.Register("MasterBubbles", typeof(ObservableCollection<AnnotationSymbol>), typeof(ReviewDetailAssociationsViewModel));

        public static readonly DependencyProperty MasterViewportsProperty =
        DependencyProperty.Register("MasterViewports", typeof(ObservableCollection<Viewport>), typeof(ReviewDetailAssociationsViewModel));

        /// <summary>
        /// Ticked bubbles; kept across refreshes to restore IsSelected, and read by select, show
        /// and delete.
        /// </summary>
        public static readonly DependencyProperty SelBubblesProperty =
        DependencyProperty.Register("SelBubbles", typeof(ObservableCollection<AnnotationSymbol>), typeof(ReviewDetailAssociationsViewModel));

        public static readonly DependencyProperty SelDetailsProperty =
        DependencyProperty.Register("SelDetails", typeof(ObservableCollection<Viewport>), typeof(ReviewDetailAssociationsViewModel));

        public string ErrorMessage
        {
            get => (string)GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }

        public string SearchDetail
        {
            get => (string)GetValue(SearchDetailProperty);
            set => SetValue(SearchDetailProperty, value);
        }

        public string SearchBubble
        {
            get => (string)GetValue(SearchBubbleProperty);
            set => SetValue(SearchBubbleProperty, value);
        }

        public ObservableCollection<ViewModel> BubbleGroups
        {
            get => (ObservableCollection<ViewModel>)GetValue(BubbleGroupsProperty);
            set => SetValue(BubbleGroupsProperty, value);
        }

        public ObservableCollection<ViewSheetModel> DetailGroups
        {
            get => (ObservableCollection<ViewSheetModel>)GetValue(DetailGroupsProperty);
            set => SetValue(DetailGroupsProperty, value);
        }

        public ObservableCollection<AnnotationSymbol> MasterBubbles
        {
            get => (ObservableCollection<AnnotationSymbol>)GetValue(MasterBubblesProperty);
            set => SetValue(MasterBubblesProperty, value);
        }

        public ObservableCollection<Viewport> MasterViewports
        {
            get => (ObservableCollection<Viewport>)GetValue(MasterViewportsProperty);
            set => SetValue(MasterViewportsProperty, value);
        }

        public ObservableCollection<AnnotationSymbol> SelBubbles
        {
            get => (ObservableCollection<AnnotationSymbol>)GetValue(SelBubblesProperty);
            set => SetValue(SelBubblesProperty, value);
        }

        public ObservableCollection<Viewport> SelDetails
        {
            get => (ObservableCollection<Viewport>)GetValue(SelDetailsProperty);
            set => SetValue(SelDetailsProperty, value);
        }

        #endregion

        /// <summary>
        /// The selections start empty and are assigned before the refresh calls, because both
        /// refresh methods read them. Both trees are then built with empty search text, so every
        /// bubble and viewport is listed and every group starts expanded.
        /// </summary>
        public ReviewDetailAssociationsViewModel(Document sourceDoc, Document destinationDoc, List<AnnotationSymbol> bubbles, List<Viewport> viewPorts, ReviewDetailAssociationsHandler handler, ExternalEvent exEvent)
        {
            this.sourceDoc = sourceDoc;
            this.destinationDoc = destinationDoc;
            m_Handler = handler;
            m_ExEvent = exEvent;
            MasterBubbles = new ObservableCollection<AnnotationSymbol>(bubbles);
            SelBubbles = new ObservableCollection<AnnotationSymbol>();
            MasterViewports = new ObservableCollection<Viewport>(viewPorts);
            SelDetails = new ObservableCollection<Viewport>();
            RefreshBubbleGroups();
            RefreshDetailGroups();
        }

        /// <summary>
        /// In this form every passed bubble and viewport starts ticked. The group trees are not
        /// built, and the handler and event stay null. BubbleGroups, DetailGroups and the commands
        /// that raise the event are therefore not ready. SelectElements, ShowElements and
        /// RemoveSelElements only need the fields set here.
        /// </summary>
        public ReviewDetailAssociationsViewModel(Document sourceDoc, List<AnnotationSymbol> bubbles, List<Viewport> viewPorts, Document destinationDoc = null)
        {
            this.sourceDoc = sourceDoc;
            this.destinationDoc = destinationDoc ?? sourceDoc;
            MasterBubbles = new ObservableCollection<AnnotationSymbol>(bubbles);
            SelBubbles = new ObservableCollection<AnnotationSymbol>(bubbles);
            MasterViewports = new ObservableCollection<Viewport>(viewPorts);
            SelDetails = new ObservableCollection<Viewport>(viewPorts);
        }

        //OK Command
        public ICommand OkCommand => new RelayCommand(a => OkCommand_Execute(), a => OkCommand_CanExecute());

        private bool OkCommand_CanExecute()
        {
            return true;
        }

        private void OkCommand_Execute()
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(OkCommand_Execute)}");

            // The request is stored before Raise so it is already in place when the handler runs.
            m_Handler.request = ReviewDetailAssociationsRequest.OK;
            m_ExEvent.Raise();
        }

        //Cancel Command
        public ICommand CancelCommand => new RelayCommand(a => CancelCommand_Execute(), a => CancelCommand_CanExecute());

        private bool CancelCommand_CanExecute()
        {
            return true;
        }

        private void CancelCommand_Execute()
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(CancelCommand_Execute)}");

            // Same pattern as OK: record Cancel, then raise.
            m_Handler.request = ReviewDetailAssociationsRequest.Cancel;
            m_ExEvent.Raise();
        }

        //Search Command
        public ICommand SearchCommand => new RelayCommand(a => SearchCommand_Execute(Convert.ToString(a)), a => SearchCommand_CanExecute());

        private bool SearchCommand_CanExecute()
        {
            return true;
        }

        private void SearchCommand_Execute(string mark)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(SearchCommand_Execute)}");

            // SearchBubble is passed as the detailId filter. The whole tree is rebuilt from
            // MasterBubbles, and ticks survive because they are kept in SelBubbles rather than
            // only on the rebuilt models.
            if (mark == BubbleMark)
                RefreshBubbleGroups(SearchBubble);
            else
                RefreshDetailGroups(SearchDetail);
        }

        //CheckAll Command
        public ICommand CheckAllCommand => new RelayCommand(a => CheckAllCommand_Execute(Convert.ToString(a)), a => CheckAllCommand_CanExecute());

        private bool CheckAllCommand_CanExecute()
        {
            return true;
        }

        private void CheckAllCommand_Execute(string mark)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(CheckAllCommand_Execute)}");

            if (mark == BubbleMark)
            {
                foreach (ViewModel v in BubbleGroups)
                {
                    foreach (DetailBubbleModel dbm in v.Bubbles)
                    {
                        // Only items flagged IsMatchedSearch are touched, and items already ticked
                        // are skipped, so this loop never adds a second copy of a bubble to
                        // SelBubbles.
                        if (dbm.IsMatchedSearch && !dbm.IsSelected)
                        {
                            dbm.IsSelected = true;
                            SelBubbles.Add(dbm.AnnoSym);
                        }
                    }
                }
            }
            else
            {
                foreach (ViewSheetModel v in DetailGroups)
                {
                    foreach (ViewPortModel vp in v.ViewPorts)
                    {
                        // Same rule for viewports: matched and unticked ones are ticked and added
                        // to SelDetails once.
                        if (vp.IsMatchedSearch && !vp.IsSelected)
                        {
                            vp.IsSelected = true;
                            SelDetails.Add(vp.ViewPort);
                        }
                    }
                }
            }
        }

        //UncheckAll Command
        public ICommand UncheckAllCommand => new RelayCommand(a => UncheckAllCommand_Execute(Convert.ToString(a)), a => UncheckAllCommand_CanExecute());

        private bool UncheckAllCommand_CanExecute()
        {
            return true;
        }

        private void UncheckAllCommand_Execute(string mark)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(UncheckAllCommand_Execute)}");

            if (mark == BubbleMark)
            {
                foreach (ViewModel v in BubbleGroups)
                {
                    foreach (DetailBubbleModel dbm in v.Bubbles)
                    {
                        // Mirror of CheckAll. Only matched, ticked items are unticked and removed;
                        // ticks on items missing from the current tree stay in SelBubbles.
                        if (dbm.IsMatchedSearch && dbm.IsSelected)
                        {
                            dbm.IsSelected = false;
                            SelBubbles.Remove(dbm.AnnoSym);
                        }
                    }
                }
            }
            else
            {
                foreach (ViewSheetModel v in DetailGroups)
                {
                    foreach (ViewPortModel vp in v.ViewPorts)
                    {
                        if (vp.IsMatchedSearch && vp.IsSelected)
                        {
                            vp.IsSelected = false;
                            SelDetails.Remove(vp.ViewPort);
                        }
                    }
                }
            }
        }

        //ExpandAllDetails Command
        public ICommand ExpandAllDetailsCommand => new RelayCommand(a => ExpandAllDetailsCommand_Execute(Convert.ToString(a)), a => ExpandAllDetailsCommand_CanExecute());

        private bool ExpandAllDetailsCommand_CanExecute()
        {
            return true;
        }

        private void ExpandAllDetailsCommand_Execute(string mark)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(ExpandAllDetailsCommand_Execute)}");

            if (mark == BubbleMark)
            {
                foreach (ViewModel v in BubbleGroups)
                {
                    // Both the group level and every item inside it are set, so nested expanders
                    // open too.
                    v.IsExpanded = true;
                    foreach (DetailBubbleModel dbm in v.Bubbles)
                        dbm.IsExpanded = true;
                }
            }
            else
            {
                foreach (ViewSheetModel v in DetailGroups)
                {
                    v.IsExpanded = true;
                    foreach (ViewPortModel vp in v.ViewPorts)
                        vp.IsExpanded = true;
                }
            }
        }

        //CollapseAllDetails Command
        public ICommand CollapseAllDetailsCommand => new RelayCommand(a => CollapseAllDetailsCommand_Execute(Convert.ToString(a)), a => CollapseAllDetailsCommand_CanExecute());

        private bool CollapseAllDetailsCommand_CanExecute()
        {
            return true;
        }

        private void CollapseAllDetailsCommand_Execute(string mark)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(CollapseAllDetailsCommand_Execute)}");

            if (mark == BubbleMark)
            {
                foreach (ViewModel v in BubbleGroups)
                {
                    // Same walk as ExpandAll, setting false at both levels.
                    v.IsExpanded = false;
                    foreach (DetailBubbleModel dbm in v.Bubbles)
                        dbm.IsExpanded = false;
                }
            }
            else
            {
                foreach (ViewSheetModel v in DetailGroups)
                {
                    v.IsExpanded = false;
                    foreach (ViewPortModel vp in v.ViewPorts)
                        vp.IsExpanded = false;
                }
            }
        }

        //SelectElements Command
        public ICommand SelectElementsCommand => new RelayCommand(a => SelectElementsCommand_Execute(Convert.ToString(a)), a => SelectElementsCommand_CanExecute(Convert.ToString(a)));

        private bool SelectElementsCommand_CanExecute(string mark)
        {
            // Enabled only when the chosen tab has at least one tick. For example, with two
            // bubbles ticked and no details, the command is enabled for "Bubble" and disabled for
            // any other parameter.
            if (mark == BubbleMark)
            {
                if (SelBubbles.Any())
                    return true;
            }
            else
            {
                if (SelDetails.Any())
                    return true;
            }
            return false;
        }

        private void SelectElementsCommand_Execute(string mark)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(SelectElementsCommand_Execute)}");

            // The mark travels through tabSelection because ExternalEvent.Raise takes no argument
            // of its own.
            m_Handler.tabSelection = mark;
            m_Handler.request = ReviewDetailAssociationsRequest.SelectItem;
            m_ExEvent.Raise();
        }

        //ShowElements Command
        public ICommand ShowElementsCommand => new RelayCommand(a => ShowElementsCommand_Execute(Convert.ToString(a)), a => ShowElementsCommand_CanExecute(Convert.ToString(a)));

        private bool ShowElementsCommand_CanExecute(string mark)
        {
            if (mark == BubbleMark)
            {
                if (SelBubbles.Any())
                    return true;
            }
            else
            {
                if (SelDetails.Any())
                    return true;
            }
            return false;
        }

        private void ShowElementsCommand_Execute(string mark)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(ShowElementsCommand_Execute)}");

            // Same hand-off as SelectElements, with ShowItem as the request.
            m_Handler.tabSelection = mark;
            m_Handler.request = ReviewDetailAssociationsRequest.ShowItem;
            m_ExEvent.Raise();
        }

        //Functions
        private void RefreshBubbleGroups(string detailId = "", List<AnnotationSymbol> bubbles = null)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(RefreshBubbleGroups)}");

            // Builds one DetailBubbleModel per bubble, restores its tick, keeps it only if it
            // passes the search, then groups the kept models by owner view title.
            List<DetailBubbleModel> tl = new List<DetailBubbleModel>();
            // Null means rebuild from the whole master list, copied into a new list first.
            if (bubbles == null)
                bubbles = new List<AnnotationSymbol>(MasterBubbles);

            foreach (AnnotationSymbol v in bubbles)
            {
                bool l = false;
                DetailBubbleModel dbm = new DetailBubbleModel(sourceDoc, v);
                if (SelBubbles != null && SelBubbles.Any())
                {
                    // Ticks are matched by element id value, not by object reference, so a bubble
                    // counts as ticked when any entry in SelBubbles has the same id.
                    List<AnnotationSymbol> w = SelBubbles.Where(qAns => ((Element)v).Id.Value == ((Element)qAns).Id.Value).ToList();
                    if (w != null && w.Any())
                        dbm.IsSelected = true;
                }
                // Empty search keeps every bubble; otherwise the test is a lower-cased substring
                // match. For example, "a5" keeps DetailId "A5.02" but drops "B1.01".
                if (string.IsNullOrEmpty(detailId))
                    l = true;
                else if (dbm.DetailId.ToLower().Contains(detailId.ToLower()))
                    l = true;
                if (l)
                    tl.Add(dbm);
            }

            // A new collection is assigned rather than cleared, so the dependency property changes
            // and bindings receive the rebuilt tree.
            BubbleGroups = new ObservableCollection<ViewModel>();
            // Groups are sorted by view title with the default string comparison, and bubbles keep
            // their input order inside each group.
            var groupOption =
                from dbm in tl
                group dbm by
                  dbm.AnnoSymOwnerView.ViewTitle into g
                orderby g.Key
                select new { GroupName = g.Key, DetailBubblesList = g };
            foreach (var g in groupOption)
            {
                // The group's view is found by comparing each view's Name with the title used as
                // the group key; FirstOrDefault takes the first such view.
                var vlist = new FilteredElementCollector(sourceDoc).OfClass(typeof(View)).Where(v => v.Name == g.GroupName);
                if (vlist == null)
                    continue;
                View gv = vlist.FirstOrDefault() as View;
                ViewModel vm = new ViewModel(gv);
                foreach (DetailBubbleModel ng in g.DetailBubblesList)
                {
                    vm.Bubbles.Add(ng);
                }
                // Every rebuilt group starts expanded, so any earlier collapse state is lost on
                // each search.
                vm.IsExpanded = true;
                BubbleGroups.Add(vm);
            }
        }

        private void RefreshDetailGroups(string viewName = "", List<Viewport> viewPorts = null)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(RefreshDetailGroups)}");

            // Same flow as RefreshBubbleGroups for viewports: restore ticks from SelDetails by id,
            // filter by Name, then group by sheet.
            List<ViewPortModel> tl = new List<ViewPortModel>();
            if (viewPorts == null)
                viewPorts = new List<Viewport>(MasterViewports);

            foreach (Viewport v in viewPorts)
            {
                bool l = false;
                ViewPortModel vpm = new ViewPortModel(v);
                if (SelDetails != null && SelDetails.Any())
                {
                    List<Viewport> w = SelDetails.Where(qVp => ((Element)v).Id.Value == ((Element)qVp).Id.Value).ToList();
                    if (w != null && w.Any())
                        vpm.IsSelected = true;
                }
                // Empty search keeps every viewport; otherwise "plan" keeps a viewport named
                // "Level 1 Plan" because both are lower-cased before the substring test.
                if (string.IsNullOrEmpty(viewName))
                    l = true;
                else if (vpm.Name.ToLower().Contains(viewName.ToLower()))
                    l = true;
                if (l)
                    tl.Add(vpm);
            }

            DetailGroups = new ObservableCollection<ViewSheetModel>();
            // Groups are keyed and ordered by the numeric sheet id, not by sheet number or name.
            // For example, sheet ids 812 and 97 come out as 97, then 812.
            var groupOption =
                from vpm in tl
                group vpm by
                  vpm.SheetId.Value into g
                orderby g.Key
                select new { GroupId = g.Key, viewPortList = g };
            foreach (var g in groupOption)
            {
                // All viewports in a group share the sheet id, so the first one is used to fetch
                // the sheet from destinationDoc. When no sheet comes back, the group and its
                // viewports are left out of the tree, but their ticks remain in SelDetails.
                ViewSheet sl = (ViewSheet)destinationDoc.GetElement(g.viewPortList.First().SheetId);
                if (sl == null)
                    continue;
                ViewSheetModel vsm = new ViewSheetModel(sl);
                foreach (ViewPortModel vp in g.viewPortList)
                    vsm.ViewPorts.Add(vp);
                vsm.IsExpanded = true;
                DetailGroups.Add(vsm);
            }
        }

        public void SelectElements(string mark)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(SelectElements)}");

            // Declared dynamic, so the Application and Selection calls below are bound at run
            // time.
            dynamic uidoc;
            string doc;

            List<ElementId> eIds = new List<ElementId>();

            if (mark == BubbleMark)
            {
                // Bubbles live in sourceDoc, so both the UI document and the path used to activate
                // the model come from it.
                uidoc = new UIDocument(sourceDoc);
                doc = sourceDoc.PathName;

                if (SelBubbles == null)
                    return;
                foreach (Element w in SelBubbles)
                {
                    // Elements deleted since they were ticked are no longer valid and are skipped,
                    // so their ids never reach the selection.
                    if (w.IsValidObject)
                    {
                        eIds.Add(w.Id);
                    }
                }
            }
            else
            {
                // Viewports live in destinationDoc, so the detail tab activates and selects in
                // that model.
                uidoc = new UIDocument(destinationDoc);
                doc = destinationDoc.PathName;

                if (SelDetails == null)
                    return;
                foreach (Element w in SelDetails)
                {
                    if (w.IsValidObject)
                    {
                        eIds.Add(w.Id);
                    }
                }
            }

            // The model is first opened or brought forward by its path, then the collected ids
            // become the selection, even when the list is empty.
            uidoc.Application.OpenAndActivateDocument(doc);
            uidoc.Selection.SetElementIds(eIds);
        }

        public void ShowElements(string mark)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(ShowElements)}");

            UIDocument uidoc;
            List<ElementId> eIds = new List<ElementId>();

            if (mark == BubbleMark)
            {
                // Collects ids the same way as SelectElements, per tab, skipping invalid elements.
                uidoc = new UIDocument(sourceDoc);

                if (SelBubbles == null)
                    return;
                foreach (Element w in SelBubbles)
                {
                    if (w.IsValidObject)
                    {
                        eIds.Add(w.Id);
                    }
                }
            }
            else
            {
                uidoc = new UIDocument(destinationDoc);

                if (SelDetails == null)
                    return;
                foreach (Element w in SelDetails)
                {
                    if (w.IsValidObject)
                    {
                        eIds.Add(w.Id);
                    }
                }
            }

            // ShowElements is called only with a non-empty id list, after the target model is
            // activated. When every ticked element is gone, the user gets a warning instead.
            if (eIds.Count > 0)
            {
                // The UIDocument returned by activation replaces the one built above before
                // ShowElements is called on it.
                uidoc = uidoc.Application.OpenAndActivateDocument(uidoc.Document.PathName);
                uidoc.ShowElements(eIds);
            }
            else
            {
                MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        public void RemoveSelElements(bool IsSolvingProcess = false)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(RemoveSelElements)}");

            // Bubble ids and viewport ids are kept apart because they are deleted from different
            // documents.
            List<ElementId> bubblesIds = new List<ElementId>();
            List<ElementId> viewportsIds = new List<ElementId>();
            foreach (AnnotationSymbol annoSym in SelBubbles)
            {
                try
                {
                    // Reading Id from an element that is no longer valid can throw. That entry is
                    // logged and skipped, so the remaining ids are still collected.
                    bubblesIds.Add(((Element)annoSym).Id);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
            foreach (Viewport vp in SelDetails)
            {
                try
                {
                    viewportsIds.Add(((Element)vp).Id);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            // Each document gets its own transaction, and an error from Delete in the first call
            // is caught inside it, so the viewport deletion still runs. With the second
            // constructor's default, both calls target the same document one after the other.
            DeleteElements(sourceDoc, IsSolvingProcess, bubblesIds);
            DeleteElements(destinationDoc, IsSolvingProcess, viewportsIds);
        }

        private void DeleteElements(Document doc, bool IsSolvingProcess, List<ElementId> ElemIds)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociationsViewModel)}.{nameof(DeleteElements)}");

            using (Transaction t = new Transaction(doc, "Delete selections"))
            {
                t.Start();
                // Errors from Delete are caught inside the open transaction, which is committed
                // either way, so the caller is not interrupted by a failed delete.
                try
                {
                    doc.Delete(ElemIds);
                }
                catch (Exception ex)
                {
                    string mssg = string.Format("Some elements cannot be removed due to dependencies or constraints.");
                    // During a solving run the failure is recorded on ExtApp.thisApp.sl instead of
                    // a dialog: Failed is set and a message is appended. Otherwise the user sees a
                    // warning box. In both cases the exception is logged.
                    if (IsSolvingProcess)
                    {
                        ExtApp.thisApp.sl.Failed = true;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", "Error collecing details : " + mssg));
                    }
                    else
                        MessageBox.Show(mssg, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    Logger.LogError(nameof(DeleteElements), ex);
                }
                t.Commit();
            }
        }
    }
}
