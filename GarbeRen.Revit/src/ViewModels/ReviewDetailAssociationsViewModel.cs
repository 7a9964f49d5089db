/*
 * Backs a WPF dialog for reviewing detail bubbles (annotation symbols read from the source
 * document) against viewports placed on sheets (read from the destination document). The master
 * collections hold every candidate. The selection collections hold the checked elements as Revit
 * objects. The refresh methods rebuild the grouped tree collections from a master list, applying
 * the search text and restoring check marks from the selection. Commands that need Revit API
 * access store a request on the handler and raise the external event. Select, show and delete then
 * read the selection collections and act on the document that owns each side.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Runtime.CompilerServices;
using System.Windows.Input;
using System.Collections.ObjectModel;

using Autodesk.Revit.UI;
using Autodesk.Revit.DB;


using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Common;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.ViewModels
{
    /// <summary>
    /// Derives from DependencyObject so every bindable value below is a dependency property, and
    /// replacing a collection notifies the bound view.
    /// </summary>
    public class ReviewDetailAssociationsViewModel : DependencyObject
    {
        /// <summary>
        /// Holds the bubbles: bubble models, owner-view lookups, and bubble selection, showing and
        /// deletion all run against this document.
        /// </summary>
        private Document sourceDoc;
        /// <summary>
        /// Holds the viewports and their sheets: sheet lookups, and detail selection, showing and
        /// deletion all run against this document.
        /// </summary>
        private Document destinationDoc;
        /// <summary>
        /// Set only by the first constructor. The OK, Cancel, select and show commands dereference
        /// it, so they need that constructor.
        /// </summary>
        public ReviewDetailAssociationsHandler m_Handler = null;
        /// <summary>
        /// Raised after the handler's request is set, so the handler's work runs later in a Revit
        /// API context rather than on the dialog's call stack.
        /// </summary>
        public ExternalEvent m_ExEvent = null;

        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register("ErrorMessage", typeof(string), typeof(ReviewDetailAssociationsViewModel));

        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        /// <summary>
        /// Search text for the detail side, read when SearchCommand runs with a parameter other
        /// than the bubble mark.
        /// </summary>
        public static readonly DependencyProperty SearchDetailProperty =
            DependencyProperty.Register("SearchDetail", typeof(string), typeof(ReviewDetailAssociationsViewModel));

        public string SearchDetail
        {
            get { return (string)GetValue(SearchDetailProperty); }
            set { SetValue(SearchDetailProperty, value); }
        }
        /// <summary>
        /// Search text for the bubble side, read when SearchCommand runs with the bubble mark.
        /// </summary>
        public static readonly DependencyProperty SearchBubbleProperty =
            DependencyProperty.Register("SearchBubble", typeof(string), typeof(ReviewDetailAssociationsViewModel));

        public string SearchBubble
        {
            get {  return (string)GetValue(SearchBubbleProperty);   }
            set  { SetValue(SearchBubbleProperty, value);  }
        }


        /// <summary>
        /// Tree source for the bubble side. RefreshBubbleGroups replaces it with a new collection
        /// instead of clearing it, so the property setter is what tells the view to rebind.
        /// </summary>
        public static readonly DependencyProperty BubbleGroupsProperty =
            DependencyProperty.Register("BubbleGroups", typeof(ObservableCollection<ViewModel>), typeof(ReviewDetailAssociationsViewModel));

        public ObservableCollection<ViewModel> BubbleGroups
        {
            get { return (ObservableCollection<ViewModel>)GetValue(BubbleGroupsProperty); }
            set { SetValue(BubbleGroupsProperty, value); }
        }

        /// <summary>
        /// Tree source for the detail side, one ViewSheetModel per sheet. RefreshDetailGroups
        /// replaces it wholesale on each refresh.
        /// </summary>
        public static readonly DependencyProperty DetailGroupsProperty =
            DependencyProperty.Register("DetailGroups", typeof(ObservableCollection<ViewSheetModel>), typeof(ReviewDetailAssociationsViewModel));
        public ObservableCollection<ViewSheetModel> DetailGroups
        {
            get { return (ObservableCollection<ViewSheetModel>)GetValue(DetailGroupsProperty); }
            set { SetValue(DetailGroupsProperty, value); }
        }


        /// <summary>
        /// Unfiltered bubble list that refreshes start from when no explicit list is passed. It is
        /// copied in the constructor, so later changes to the caller's list do not show here.
        /// </summary>
        public static readonly DependencyProperty MasterBubblesProperty =
            DependencyProperty.Register("MasterBubbles", typeof(ObservableCollection<AnnotationSymbol>), typeof(ReviewDetailAssociationsViewModel));

        public ObservableCollection<AnnotationSymbol> MasterBubbles
        {
            get { return (ObservableCollection<AnnotationSymbol>)GetValue(MasterBubblesProperty); }
            set { SetValue(MasterBubblesProperty, value); }
        }

        /// <summary>
        /// Unfiltered viewport list, used like MasterBubbles for the detail side.
        /// </summary>
        public static readonly DependencyProperty MasterViewportsProperty =
            DependencyProperty.Register("MasterViewports", typeof(ObservableCollection<Viewport>), typeof(ReviewDetailAssociationsViewModel));

        public ObservableCollection<Viewport> MasterViewports
        {
            get { return (ObservableCollection<Viewport>)GetValue(MasterViewportsProperty); }
            set { SetValue(MasterViewportsProperty, value); }
        }


        /// <summary>
        /// Checked bubbles, kept as Revit elements rather than models. Refreshes recreate every
        /// model, and the check marks are rebuilt by matching ids against this list.
        /// </summary>
        public static readonly DependencyProperty SelBubblesProperty =
            DependencyProperty.Register("SelBubbles", typeof(ObservableCollection<AnnotationSymbol>), typeof(ReviewDetailAssociationsViewModel));

        public ObservableCollection<AnnotationSymbol> SelBubbles
        {
            get { return (ObservableCollection<AnnotationSymbol>)GetValue(SelBubblesProperty); }
            set { SetValue(SelBubblesProperty, value); }
        }

        /// <summary>
        /// Checked viewports. Refreshes read it to restore check marks; select, show and delete act
        /// on it directly.
        /// </summary>
        public static readonly DependencyProperty SelDetailsProperty =
            DependencyProperty.Register("SelDetails", typeof(ObservableCollection<Viewport>), typeof(ReviewDetailAssociationsViewModel));

        public ObservableCollection<Viewport> SelDetails
        {
            get { return (ObservableCollection<Viewport>)GetValue(SelDetailsProperty); }
            set { SetValue(SelDetailsProperty, value); }
        }


        #region OkCommand

        /// <summary>
        /// Builds a new RelayCommand on each read. The command holds no state of its own;
        /// everything it needs lives on this object.
        /// </summary>
        public ICommand OkCommand
        {
            get { return new RelayCommand(a0 => OkCommand_Execute(), a0 => OkCommand_CanExecute()); }
        }

        private bool OkCommand_CanExecute()
        {
            return (true);
        }

        /// <summary>
        /// The request must be stored before Raise. The handler reads it when the external event
        /// fires, so raising first could act on a stale request.
        /// </summary>
        private void OkCommand_Execute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "OkCommand_Execute"), (Dictionary<string, object>)null);

            m_Handler.request = ReviewDetailAssociationsRequest.OK;
            m_ExEvent.Raise();
        }
        #endregion

        #region CancelCommand
        public ICommand CancelCommand
        {
            get { return new RelayCommand(a0 => CancelCommand_Execute(), a0 => CancelCommand_CanExecute()); }
        }

        private bool CancelCommand_CanExecute()
        {
            return (true);
        }

        /// <summary>
        /// Same pattern as OK. Only the request value differs.
        /// </summary>
        private void CancelCommand_Execute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "CancelCommand_Execute"), (Dictionary<string, object>)null);

            m_Handler.request = ReviewDetailAssociationsRequest.Cancel;
            m_ExEvent.Raise();
        }
        #endregion
        #region SearchCommand
        public ICommand SearchCommand
        {
            get { return new RelayCommand(a0 => SearchCommand_Execute(Conversions.ToString(a0)), a0 => SearchCommand_CanExecute()); }
        }

        private bool SearchCommand_CanExecute()
        {
            return (true);
        }

        /// <summary>
        /// The command parameter is compared ordinally with this value. Any other parameter,
        /// whatever it is, selects the detail side.
        /// </summary>
        string BubbleMark = "Bubble";
        /// <summary>
        /// Re-runs the matching refresh with its search text and no explicit list, so filtering
        /// always starts again from the full master list.
        /// </summary>
        private void SearchCommand_Execute(string mark)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "SearchCommand_Execute"), (Dictionary<string, object>)null);

            if (mark == BubbleMark) RefreshBubbleGroups(SearchBubble);
            else RefreshDetailGroups(SearchDetail);
        }

        #endregion

        #region CheckAllCommand
        public ICommand CheckAllCommand
        {
            get { return new RelayCommand(a0 => CheckAllCommand_Execute(Conversions.ToString(a0)), a0 => CheckAllCommand_CanExecute()); }
        }

        private bool CheckAllCommand_CanExecute()
        {
            return (true);
        }

        /// <summary>
        /// Checks only items that match the current search and are not yet checked. Skipping
        /// checked items keeps a symbol from being added to SelBubbles twice. For example, with
        /// five bubbles of which three match and one is already checked, two are added.
        /// </summary>
        private void CheckAllCommand_Execute(string mark)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "CheckAllCommand_Execute"), (Dictionary<string, object>)null);

            if (mark == BubbleMark)
            {
                foreach (ViewModel vm in BubbleGroups)
                {
                    foreach (DetailBubbleModel bubbleModel in vm.Bubbles)
                    {
                        if (bubbleModel.IsMatchedSearch && !bubbleModel.IsSelected)
                        { bubbleModel.IsSelected = true; SelBubbles.Add(bubbleModel.AnnoSym); }
                    }
                }
            }
            else
            {
                foreach (ViewSheetModel vsm in DetailGroups)
                {
                    foreach (ViewPortModel vpm in vsm.ViewPorts)
                    {
                        if (vpm.IsMatchedSearch && !vpm.IsSelected)
                        { vpm.IsSelected = true; SelDetails.Add(vpm.ViewPort); }
                    }
                }
            }
        }


        #endregion

        #region UncheckAllCommand
        public ICommand UncheckAllCommand
        {
            get { return new RelayCommand(a0 => UncheckAllCommand_Execute(Conversions.ToString(a0)), a0 => UncheckAllCommand_CanExecute()); }
        }

        private bool UncheckAllCommand_CanExecute()
        {
            return (true);
        }

        /// <summary>
        /// Mirrors CheckAll. Only matching items that are checked are cleared, so checked items
        /// hidden by the search stay in the selection.
        /// </summary>
        private void UncheckAllCommand_Execute(string mark)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "UncheckAllCommand_Execute"), (Dictionary<string, object>)null);

            if (mark == BubbleMark)
            {
                foreach (ViewModel vm in BubbleGroups)
                {
                    foreach (DetailBubbleModel bubbleModel in vm.Bubbles)
                    {
                        if (bubbleModel.IsMatchedSearch && bubbleModel.IsSelected)
                        {   bubbleModel.IsSelected = false; SelBubbles.Remove(bubbleModel.AnnoSym); }
                    }
                }
            }
            else
            {
                foreach (ViewSheetModel vsm in DetailGroups)
                {
                    foreach (ViewPortModel vpm in vsm.ViewPorts)
                    {
                        if (vpm.IsMatchedSearch && vpm.IsSelected)
                        { vpm.IsSelected = false; SelDetails.Remove(vpm.ViewPort); }
                    }
                }
            }
        }
        #endregion

        #region ExpandAllDetailsCommand
        public ICommand ExpandAllDetailsCommand
        {
            get { return new RelayCommand(a0 => ExpandAllDetailsCommand_Execute(Conversions.ToString(a0)), a0 => ExpandAllDetailsCommand_CanExecute()); }
        }

        private bool ExpandAllDetailsCommand_CanExecute()
        {
            return (true);
        }

        /// <summary>
        /// Sets the flag on both levels, the group and each child model, so nested rows open as
        /// well as the group rows.
        /// </summary>
        private void ExpandAllDetailsCommand_Execute(string mark)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "ExpandAllDetailsCommand_Execute"), (Dictionary<string, object>)null);
            if (mark == BubbleMark)
            {
                foreach (ViewModel vm in BubbleGroups)
                { vm.IsExpanded = true; foreach (DetailBubbleModel bubbleModel in vm.Bubbles) bubbleModel.IsExpanded = true; }
            }
            else
            {
                foreach (ViewSheetModel vsm in DetailGroups)
                { vsm.IsExpanded = true; foreach (ViewPortModel vpm in vsm.ViewPorts) vpm.IsExpanded = true; }
            }
        }
        #endregion

        #region CollapseAllDetailsCommand
        public ICommand CollapseAllDetailsCommand
        {
            get { return new RelayCommand(a0 => CollapseAllDetailsCommand_Execute(Conversions.ToString(a0)), a0 => CollapseAllDetailsCommand_CanExecute()); }
        }

        private bool CollapseAllDetailsCommand_CanExecute()
        {
            return (true);
        }

        /// <summary>
        /// Same traversal as expand, with the flags set to false.
        /// </summary>
        private void CollapseAllDetailsCommand_Execute(string mark)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "CollapseAllDetailsCommand_Execute"), (Dictionary<string, object>)null);
            if (mark == BubbleMark)
            {
                foreach (ViewModel vm in BubbleGroups)
                { vm.IsExpanded = false; foreach (DetailBubbleModel bubbleModel in vm.Bubbles) bubbleModel.IsExpanded = false; }
            }
            else
            {
                foreach (ViewSheetModel vsm in DetailGroups)
                { vsm.IsExpanded = false; foreach (ViewPortModel vpm in vsm.ViewPorts) vpm.IsExpanded = false; }
            }
        }
        #endregion


        #region SelectElementsCommand
        public ICommand SelectElementsCommand
        {
            get { return new RelayCommand(a0 => SelectElementsCommand_Execute(Conversions.ToString(a0)), a0 => SelectElementsCommand_CanExecute(Conversions.ToString(a0))); }
        }

        /// <summary>
        /// Enabled only while the selection list for the requested side has at least one element.
        /// </summary>
        private bool SelectElementsCommand_CanExecute(string mark)
        {
            if (mark == BubbleMark)
            { if (SelBubbles.Any()) return (true); }
            else
            { if (SelDetails.Any()) return (true); }
            return (false);
        }

        /// <summary>
        /// Passes the mark through tabSelection so the handler knows which side's selection to act
        /// on when the event fires.
        /// </summary>
        private void SelectElementsCommand_Execute(string mark)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "SelectElementsCommand_Execute"), (Dictionary<string, object>)null);

            m_Handler.tabSelection = mark;
            m_Handler.request = ReviewDetailAssociationsRequest.SelectItem;
            m_ExEvent.Raise();
        }
        #endregion

        #region ShowElementsCommand
        public ICommand ShowElementsCommand
        {
            get { return new RelayCommand(a0 => ShowElementsCommand_Execute(Conversions.ToString(a0)), a0 => ShowElementsCommand_CanExecute(Conversions.ToString(a0))); }
        }

        private bool ShowElementsCommand_CanExecute(string mark)
        {
            if (mark == BubbleMark)
            { if (SelBubbles.Any()) return (true); }
            else
            { if (SelDetails.Any()) return (true); }
            return (false);
        }

        /// <summary>
        /// Same hand-off as select, with the ShowItem request.
        /// </summary>
        private void ShowElementsCommand_Execute(string mark)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "ShowElementsCommand_Execute"), (Dictionary<string, object>)null);

            m_Handler.tabSelection = mark;
            m_Handler.request = ReviewDetailAssociationsRequest.ShowItem;
            m_ExEvent.Raise();
        }
        #endregion


        /// <summary>
        /// Builds one DetailBubbleModel per symbol and checks it if its id is in SelBubbles. It
        /// keeps the model when the search text is empty or is a case-insensitive substring of
        /// DetailId, then groups the kept models by the owner view's title in ascending order. For
        /// example, search "a1" keeps DetailId "A101", because "a101" contains "a1".
        /// </summary>
        private void RefreshBubbleGroups(string detailId = "", List<AnnotationSymbol>? bubbles = null)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "RefreshBubbleGroups"), (Dictionary<string, object>)null);

            List<DetailBubbleModel> QBubbles = new List<DetailBubbleModel>();
            if (bubbles == null) bubbles = new List<AnnotationSymbol>(MasterBubbles);
            foreach(AnnotationSymbol qAns in bubbles)
            {
                bool IsInserted = false;
                DetailBubbleModel dbm = new DetailBubbleModel(sourceDoc, qAns);
                if (SelBubbles != null && SelBubbles.Any())
                {
                    // Matches by element id value rather than by object reference, so a different
                    // wrapper instance for the same element still counts as selected.
                    List<AnnotationSymbol> SelBub = SelBubbles.Where(qSelBb => qSelBb.Id.Value == qAns.Id.Value).ToList();
                    if (SelBub != null && SelBub.Any()) dbm.IsSelected = true;
                }
                // An empty or null search keeps every bubble.
                if (string.IsNullOrEmpty(detailId)) IsInserted = true;
                else if (dbm.DetailId.ToLower().Contains(detailId.ToLower())) IsInserted = true;
                if (IsInserted) QBubbles.Add(dbm);
            }

            BubbleGroups = new ObservableCollection<ViewModel>();
            // Groups are ordered by title with the default string ordering, so the tree lists
            // views alphabetically.
            var groups = QBubbles.GroupBy(dbm => dbm.AnnoSymOwnerView.ViewTitle, (GroupName, a) => new { GroupName, DetailBubbles = a }).OrderBy(a=>a.GroupName);
            foreach (var group in groups)
            {
                // Each group runs a fresh collector over all views in the source document to find
                // its view.
                var views = new FilteredElementCollector(sourceDoc);
                views.OfClass(typeof(View));
                IEnumerable<Element> View1Filter = views.Where(v => String.CompareOrdinal(v.Name, group.GroupName) == 0);
                if (View1Filter == null) continue;
                // Takes the first view whose Name equals the group title ordinally
                // (case-sensitive). The result is null when no view name matches.
                View qView = View1Filter.FirstOrDefault() as View;
                ViewModel vm = new ViewModel(qView);
                foreach (DetailBubbleModel dbm in group.DetailBubbles) vm.Bubbles.Add(dbm);
                // New groups start expanded. The expand state of the replaced groups is not
                // carried over.
                vm.IsExpanded = true;
                BubbleGroups.Add(vm);
            }
        }

        /// <summary>
        /// Mirrors RefreshBubbleGroups for viewports. The search is a case-insensitive substring of
        /// the viewport model's Name, and groups are keyed by the numeric sheet id. For example,
        /// viewports on sheets 300 and 120 produce the sheet 120 group first.
        /// </summary>
        private void RefreshDetailGroups( string viewName = "", List<Viewport>? viewPorts = null)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "RefreshDetailGroups"), (Dictionary<string, object>)null);

            List<ViewPortModel> vpms = new List<ViewPortModel>();
            if (viewPorts == null) viewPorts = new List<Viewport>(MasterViewports);
            foreach (Viewport qVp in viewPorts)
            {
                bool IsInserted = false;
                ViewPortModel vpm = new ViewPortModel(qVp);
                if (SelDetails != null && SelDetails.Any())
                {
                    List<Viewport> SelDet = SelDetails.Where(qSelVp => qSelVp.Id.Value == qVp.Id.Value).ToList();
                    if (SelDet != null && SelDet.Any()) vpm.IsSelected = true;
                }
                if (string.IsNullOrEmpty(viewName)) IsInserted = true;
                else if (vpm.Name.ToLower().Contains(viewName.ToLower())) IsInserted = true;
                if (IsInserted) vpms.Add(vpm);
            }

            DetailGroups = new ObservableCollection<ViewSheetModel>();
            var groups = vpms.GroupBy(vpm => vpm.SheetId.Value, (GroupId, a) => new { GroupId, viewPortList = a }).OrderBy(a => a.GroupId);
            foreach (var group in groups)
            {
                // All viewports in a group share one SheetId, so the first one is enough to fetch
                // the sheet from the destination document.
                ViewSheet? qVS = (ViewSheet)destinationDoc.GetElement(group.viewPortList.First().SheetId);
                // A group whose sheet lookup returns null is left out, along with its viewports.
                if (qVS == null) continue;
                ViewSheetModel vsm = new ViewSheetModel(qVS);
                foreach (var vp in group.viewPortList) vsm.ViewPorts.Add(vp);
                vsm.IsExpanded = true;
                DetailGroups.Add(vsm);
            }
        }

        /// <summary>
        /// Picks the document by mark and collects ids of selected elements that are still valid,
        /// skipping those deleted since they were listed. It then activates that document by path
        /// and sets the selection there.
        /// </summary>
        public void SelectElements(string mark)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "SelectElements"), (Dictionary<string, object>)null);

            UIDocument uiDoc;
            string fileName;
            List<ElementId> selIdColl = new List<ElementId>();
            if (mark == BubbleMark)
            {
                uiDoc = new UIDocument(sourceDoc);
                fileName = sourceDoc.PathName;
                // The UIDocument is already created, but returning here leaves the Revit selection
                // unchanged.
                if (SelBubbles == null) return;
                foreach (AnnotationSymbol qAns in SelBubbles)
                    if (qAns.IsValidObject)  selIdColl.Add(qAns.Id);
            }
            else
            {
                uiDoc = new UIDocument(destinationDoc);
                fileName = destinationDoc.PathName;
                if (SelDetails == null) return;
                foreach (Viewport qVp in SelDetails)
                    if (qVp.IsValidObject) selIdColl.Add(qVp.Id);
            }
            // Activation uses the stored path. The selection is then set through the UIDocument
            // built before activation, and an empty id list leaves nothing selected.
            uiDoc.Application.OpenAndActivateDocument(fileName);
            uiDoc.Selection.SetElementIds(selIdColl);
        }

        /// <summary>
        /// Like SelectElements, but it zooms the view to the elements instead of selecting them,
        /// and it warns instead of acting when no valid element remains.
        /// </summary>
        public void ShowElements(string mark)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "ShowElements"), (Dictionary<string, object>)null);
            UIDocument uiDoc;
            List<ElementId> selIdColl = new List<ElementId>();
            if (mark == BubbleMark)
            {
                uiDoc = new UIDocument(sourceDoc);
                if (SelBubbles == null) return;
                foreach (AnnotationSymbol qAns in SelBubbles)
                    if (qAns.IsValidObject) selIdColl.Add(qAns.Id);
            }
            else
            {
                uiDoc = new UIDocument(destinationDoc);
                if (SelDetails == null) return;
                foreach (Viewport qVp in SelDetails)
                    if (qVp.IsValidObject) selIdColl.Add(qVp.Id);
            }
            if(selIdColl.Count != 0)
            {
                // Uses the UIDocument returned by activation, so ShowElements targets the document
                // that is now active.
                uiDoc = uiDoc.Application.OpenAndActivateDocument(uiDoc.Document.PathName);
                uiDoc.ShowElements(selIdColl);
            }
            else
            {
                MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }
        /// <summary>
        /// Collects the ids of every selected bubble and viewport and deletes each set from its own
        /// document in a separate transaction, bubbles first. IsSolvingProcess is passed on to
        /// choose how a failure is reported.
        /// </summary>
        public void RemoveSelElements(bool IsSolvingProcess = false)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "RemoveSelElements"), (Dictionary<string, object>)null);

            List<ElementId> SelBubElemIds = new List<ElementId>();
            List<ElementId> SelDetElemIds = new List<ElementId>();

            foreach (AnnotationSymbol SelBub in SelBubbles)
            {
                // An element whose Id cannot be read is logged as a warning and skipped, so one
                // bad entry does not stop collection of the others.
                try { SelBubElemIds.Add(SelBub.Id); }
                catch (Exception ex) { Logger.LogWarning(ex); }
            }

            foreach (Viewport SelDet in SelDetails)
            {
                try { SelDetElemIds.Add(SelDet.Id); }
                catch (Exception ex) { Logger.LogWarning(ex); }
            }

            DeleteElements(sourceDoc, IsSolvingProcess, SelBubElemIds);
            DeleteElements(destinationDoc, IsSolvingProcess, SelDetElemIds);
        }
        /// <summary>
        /// Runs the deletion inside one named transaction on the given document. A failure is
        /// caught inside the transaction, so Commit still runs and the document is left with no
        /// open transaction.
        /// </summary>
        private void DeleteElements(Document doc, bool IsSolvingProcess, List<ElementId> ElemIds)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ReviewDetailAssociationsViewModel", "DeleteElements"), (Dictionary<string, object>)null);
            using (Transaction tx = new Transaction(doc, "Delete selections"))
            {
                tx.Start();
                {
                    try { doc.Delete(ElemIds); }
                    catch (Exception ex)
                    {
                        string message = "Some elements cannot be removed due to dependencies or constraints.";
                        // Outside a solving process the user sees a warning box. During one, the
                        // failure goes to ExtApp.thisApp.sl: its Failed flag is set and a failure
                        // message is added. The exception is logged either way.
                        if (IsSolvingProcess==false)
                            MessageBox.Show(message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                        else { ExtApp.thisApp.sl.Failed = true; ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new Common.Models.FailureMessage("", "Error collecing details : " + message)); }
                        Logger.LogError("DeleteElements", ex);
                    }
                }
                tx.Commit();
            }
        }
        #region "Constructor"

        /// <summary>
        /// Used with the dialog. It stores the handler and external event, copies the master lists,
        /// starts with nothing checked and builds both trees once.
        /// </summary>
        public ReviewDetailAssociationsViewModel(Document sourceDoc, Document destinationDoc, List<AnnotationSymbol> bubbles, List<Viewport> viewPorts, ReviewDetailAssociationsHandler handler,ExternalEvent exEvent)
        {
            this.sourceDoc = sourceDoc;
            this.destinationDoc = destinationDoc;
            m_Handler = handler;
            m_ExEvent = exEvent;

            MasterBubbles = new ObservableCollection<AnnotationSymbol>(bubbles);
            SelBubbles = new ObservableCollection<AnnotationSymbol>();

            MasterViewports = new ObservableCollection<Viewport>(viewPorts);
            SelDetails =new ObservableCollection<Viewport>();

            RefreshBubbleGroups();
            RefreshDetailGroups();

        }

        /// <summary>
        /// Builds no trees and sets no handler or event. Everything passed in starts selected, so
        /// RemoveSelElements, SelectElements and ShowElements act on every bubble and viewport
        /// given. When destinationDoc is omitted, both sides use sourceDoc.
        /// </summary>
        public ReviewDetailAssociationsViewModel(Document sourceDoc, List<AnnotationSymbol> bubbles, List<Viewport> viewPorts, Document? destinationDoc=null)
        {
            this.sourceDoc = sourceDoc;
            this.destinationDoc = (destinationDoc== null)?sourceDoc: destinationDoc;

            MasterBubbles = new ObservableCollection<AnnotationSymbol>(bubbles);
            SelBubbles = new ObservableCollection<AnnotationSymbol>(bubbles);

            MasterViewports = new ObservableCollection<Viewport>(viewPorts);
            SelDetails = new ObservableCollection<Viewport>(viewPorts);

        }

        #endregion

    }

}
