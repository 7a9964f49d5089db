/*
 * Drives a WPF detail browser inside Revit: dependency properties hold the settings, selections,
 * condition filters and view checklist that the window binds to. Commands do no model work
 * themselves. They store a request on the shared handler and raise the external event, while the
 * public methods that take a Document select, show or delete bubbles and viewports. RefreshDetails
 * rebuilds the list in stages: it reads bubbles from sourceDoc, matches them to details in
 * destinationDoc, filters by checked views and search text, marks errors and keeps only the
 * enabled condition categories. The master toggles and their children coordinate through change
 * and coercion callbacks and the shared isPartialSelection flag.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Common.Namings;
using GarbeRen.Revit.CommandPanel;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Namings;
using GarbeRen.Revit.Properties;
using GarbeRen.Revit.Utility;

namespace GarbeRen.Revit.ViewModels
{
    public class DetailBrowserViewModel : DependencyObject
    {
        #region Structure
        /// <summary>
        /// Backing store for the list the browser shows. RefreshDetails assigns a new collection on
        /// every run instead of editing this one, and RemoveDetail is the only code here that
        /// removes an item from the current collection.
        /// </summary>
        public static DependencyProperty DetailsProperty =
    DependencyProperty.Register(
        nameof(Details),
        typeof(ObservableCollection<ViewDraftingModel>),
        typeof(DetailBrowserViewModel));

        public ObservableCollection<ViewDraftingModel> Details
        {
            get { return (ObservableCollection<ViewDraftingModel>)GetValue(DetailsProperty); }
            set { SetValue(DetailsProperty, value); }
        }

        /// <summary>
        /// Caption rebuilt by SyncSearchCopeWithActiveView on each RefreshDetails. It is either
        /// "View: " plus the active view name or "Project: " plus the destination file name.
        /// </summary>
        public static readonly DependencyProperty SearchScopeProperty =
    DependencyProperty.Register(
        nameof(SearchScope),
        typeof(string),
        typeof(DetailBrowserViewModel));

        public string SearchScope
        {
            get { return (string)GetValue(SearchScopeProperty); }
            set { SetValue(SearchScopeProperty, value); }
        }

        /// <summary>
        /// Single selected detail. Detail commands treat the selection as empty only when this is
        /// null and SelDetails has no items. The single-detail bubble edit and the selected-bubble
        /// removal read this one as the owner of the chosen bubbles.
        /// </summary>
        public static DependencyProperty SelDetailProperty =
    DependencyProperty.Register(
        nameof(SelDetail),
        typeof(ViewDraftingModel),
        typeof(DetailBrowserViewModel));

        public ViewDraftingModel SelDetail
        {
            get { return (ViewDraftingModel)GetValue(SelDetailProperty); }
            set { SetValue(SelDetailProperty, value); }
        }

        /// <summary>
        /// Multi-selection of details, created empty in the constructor. Removing, selecting and
        /// showing details all iterate over this collection, not over SelDetail.
        /// </summary>
        public static DependencyProperty SelDetailsProperty =
    DependencyProperty.Register(
        nameof(SelDetails),
        typeof(ObservableCollection<ViewDraftingModel>),
        typeof(DetailBrowserViewModel));

        public ObservableCollection<ViewDraftingModel> SelDetails
        {
            get { return (ObservableCollection<ViewDraftingModel>)GetValue(SelDetailsProperty); }
            set { SetValue(SelDetailsProperty, value); }
        }

        /// <summary>
        /// Set to true by both edit commands before they raise the external event; nothing in this
        /// class sets it back to false.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
    DependencyProperty.Register(
        nameof(WaitingForRevit),
        typeof(bool),
        typeof(DetailBrowserViewModel));

        public bool WaitingForRevit
        {
            get { return (bool)GetValue(WaitingForRevitProperty); }
            set { SetValue(WaitingForRevitProperty, value); }
        }

        /// <summary>
        /// All seven condition flags share OnConditionChanged. When one of them is switched off
        /// while ShowAllConditions is on, the master switch is turned off without clearing the
        /// other six. This flag keeps details that have bubbles but no drafting view of their name
        /// in destinationDoc.
        /// </summary>
        public static readonly DependencyProperty AssignedDetailNotCollectedProperty =
     DependencyProperty.Register(
         nameof(AssignedDetailNotCollected),
         typeof(bool),
         typeof(DetailBrowserViewModel),
         new FrameworkPropertyMetadata(OnConditionChanged)); // Add property changed callback

        public bool AssignedDetailNotCollected
        {
            get { return (bool)GetValue(AssignedDetailNotCollectedProperty); }
            set { SetValue(AssignedDetailNotCollectedProperty, value); }
        }

        /// <summary>
        /// Keeps entries whose ViewDraftingName is empty (see GetNonAssignedBubbles).
        /// </summary>
        public static readonly DependencyProperty NonAssignedBubbleProperty =
            DependencyProperty.Register(
                nameof(NonAssignedBubble),
                typeof(bool),
                typeof(DetailBrowserViewModel),
                new FrameworkPropertyMetadata(OnConditionChanged));

        public bool NonAssignedBubble
        {
            get { return (bool)GetValue(NonAssignedBubbleProperty); }
            set { SetValue(NonAssignedBubbleProperty, value); }
        }

        /// <summary>
        /// Keeps entries that have no bubbles at all (see GetNonAssignedDetails).
        /// </summary>
        public static readonly DependencyProperty NonAssignedDetailProperty =
            DependencyProperty.Register(
                nameof(NonAssignedDetail),
                typeof(bool),
                typeof(DetailBrowserViewModel),
                new FrameworkPropertyMetadata(OnConditionChanged));

        public bool NonAssignedDetail
        {
            get { return (bool)GetValue(NonAssignedDetailProperty); }
            set { SetValue(NonAssignedDetailProperty, value); }
        }

        /// <summary>
        /// Keeps entries whose drafting view exists in destinationDoc but is not among the details
        /// found on the detail sheets.
        /// </summary>
        public static readonly DependencyProperty DetailCollectedNotOnSheetProperty =
            DependencyProperty.Register(
                nameof(DetailCollectedNotOnSheet),
                typeof(bool),
                typeof(DetailBrowserViewModel),
                new FrameworkPropertyMetadata(OnConditionChanged));

        public bool DetailCollectedNotOnSheet
        {
            get { return (bool)GetValue(DetailCollectedNotOnSheetProperty); }
            set { SetValue(DetailCollectedNotOnSheetProperty, value); }
        }

        /// <summary>
        /// Keeps entries whose bubbles carry a sheet number or viewport number that differs from
        /// the viewport placing the detail.
        /// </summary>
        public static readonly DependencyProperty BubbleDataMismatchProperty =
            DependencyProperty.Register(
                nameof(BubbleDataMismatch),
                typeof(bool),
                typeof(DetailBrowserViewModel),
                new FrameworkPropertyMetadata(OnConditionChanged));

        public bool BubbleDataMismatch
        {
            get { return (bool)GetValue(BubbleDataMismatchProperty); }
            set { SetValue(BubbleDataMismatchProperty, value); }
        }

        /// <summary>
        /// Keeps entries with bubbles whose name has no drafting view in the linked reference
        /// project. It keeps nothing when no reference project is selected or when the link's
        /// document cannot be obtained.
        /// </summary>
        public static readonly DependencyProperty AssignedDetailNotInReferenceProjectProperty =
            DependencyProperty.Register(
                nameof(AssignedDetailNotInReferenceProject),
                typeof(bool),
                typeof(DetailBrowserViewModel),
                new FrameworkPropertyMetadata(OnConditionChanged));


        public bool AssignedDetailNotInReferenceProject
        {
            get { return (bool)GetValue(AssignedDetailNotInReferenceProjectProperty); }
            set { SetValue(AssignedDetailNotInReferenceProjectProperty, value); }
        }

        /// <summary>
        /// Keeps entries with no error flag, a non-empty name and at least one bubble. This
        /// category is checked first, so the other categories only add entries it did not take.
        /// </summary>
        public static readonly DependencyProperty NoErrorsDetectedProperty =
       DependencyProperty.Register(
           nameof(NoErrorsDetected),
           typeof(bool),
           typeof(DetailBrowserViewModel),
           new FrameworkPropertyMetadata(OnConditionChanged));

        public bool NoErrorsDetected
        {
            get { return (bool)GetValue(NoErrorsDetectedProperty); }
            set { SetValue(NoErrorsDetectedProperty, value); }
        }

        /// <summary>
        /// Master switch for the seven condition flags. A user change copies its value to all of
        /// them through OnShowAllConditionsChanged. A change made by OnConditionChanged sets
        /// isPartialSelection first, so that cascade is skipped.
        /// </summary>
        public static readonly DependencyProperty ShowAllConditionsProperty =
           DependencyProperty.Register(
               nameof(ShowAllConditions),
               typeof(bool),
               typeof(DetailBrowserViewModel),
               new FrameworkPropertyMetadata(OnShowAllConditionsChanged));

        public bool ShowAllConditions
        {
            get { return (bool)GetValue(ShowAllConditionsProperty); }
            set { SetValue(ShowAllConditionsProperty, value); }
        }

        /// <summary>
        /// Master switch for the view checklist. WPF runs the coercion callback before the change
        /// callback, and RefreshViews also calls the coercion callback directly to re-apply the
        /// current value to a rebuilt list.
        /// </summary>
        public static readonly DependencyProperty ShowAllViewsProperty =
          DependencyProperty.Register(
              nameof(ShowAllViews),
              typeof(bool),
              typeof(DetailBrowserViewModel),
              new FrameworkPropertyMetadata(OnShowAllViewsChanged, CoerceOnShowAllViewsChanged));

        public bool ShowAllViews
        {
            get { return (bool)GetValue(ShowAllViewsProperty); }
            set { SetValue(ShowAllViewsProperty, value); }
        }

        /// <summary>
        /// Checklist of owner views. Only bubbles whose owner view title is checked here survive
        /// RefreshDetails; bubbles without an owner view are never removed by it.
        /// </summary>
        public static DependencyProperty ViewsProperty =
            DependencyProperty.Register(
                nameof(Views),
                typeof(ObservableCollection<ViewModel>),
                typeof(DetailBrowserViewModel));

        public ObservableCollection<ViewModel> Views
        {
            get { return (ObservableCollection<ViewModel>)GetValue(ViewsProperty); }
            set { SetValue(ViewsProperty, value); }
        }

        /// <summary>
        /// Case-insensitive substring filter on ViewDraftingName, applied after the view filter; an
        /// empty value keeps every entry.
        /// </summary>
        public static readonly DependencyProperty SearchDetailProperty =
    DependencyProperty.Register(
        nameof(SearchDetail),
        typeof(string),
        typeof(DetailBrowserViewModel));

        public string SearchDetail
        {
            get { return (string)GetValue(SearchDetailProperty); }
            set { SetValue(SearchDetailProperty, value); }
        }

        /// <summary>
        /// Linked reference project. Its change callback mirrors FilePath into
        /// SelReferenceProjectName, or an empty string when the link is null.
        /// </summary>
        public static readonly DependencyProperty SelReferenceProjectProperty =
   DependencyProperty.Register(
       nameof(SelReferenceProject),
       typeof(RevitLinkModel),
       typeof(DetailBrowserViewModel),
       new FrameworkPropertyMetadata(OnSelReferenceProjectChanged));

        public RevitLinkModel SelReferenceProject
        {
            get { return (RevitLinkModel)GetValue(SelReferenceProjectProperty); }
            set { SetValue(SelReferenceProjectProperty, value); }
        }

        public static readonly DependencyProperty SelReferenceProjectNameProperty =
DependencyProperty.Register(
    nameof(SelReferenceProjectName),
    typeof(string),
    typeof(DetailBrowserViewModel));

        public string SelReferenceProjectName
        {
            get { return (string)GetValue(SelReferenceProjectNameProperty); }
            set { SetValue(SelReferenceProjectNameProperty, value); }
        }

        /// <summary>
        /// Template sheet type; its change callback keeps SelTemplateSheetName in step with it.
        /// </summary>
        public static readonly DependencyProperty SelTemplateSheetProperty =
DependencyProperty.Register(
nameof(SelTemplateSheet),
typeof(FamilySymbol),
typeof(DetailBrowserViewModel),
new FrameworkPropertyMetadata(OnSelTemplateSheetChanged));

        public FamilySymbol SelTemplateSheet
        {
            get { return (FamilySymbol)GetValue(SelTemplateSheetProperty); }
            set { SetValue(SelTemplateSheetProperty, value); }
        }

        public static readonly DependencyProperty SelTemplateSheetNameProperty =
DependencyProperty.Register(
nameof(SelTemplateSheetName),
typeof(string),
typeof(DetailBrowserViewModel));

        public string SelTemplateSheetName
        {
            get { return (string)GetValue(SelTemplateSheetNameProperty); }
            set { SetValue(SelTemplateSheetNameProperty, value); }
        }

        /// <summary>
        /// Template view title type; its change callback keeps SelTemplateViewTitleName in step
        /// with its Name.
        /// </summary>
        public static readonly DependencyProperty SelTemplateViewTitleProperty =
DependencyProperty.Register(
nameof(SelTemplateViewTitle),
typeof(ElementType),
typeof(DetailBrowserViewModel),
new FrameworkPropertyMetadata(OnSelTemplateViewTitleChanged));

        public ElementType SelTemplateViewTitle
        {
            get { return (ElementType)GetValue(SelTemplateViewTitleProperty); }
            set { SetValue(SelTemplateViewTitleProperty, value); }
        }

        public static readonly DependencyProperty SelTemplateViewTitleNameProperty =
DependencyProperty.Register(
    nameof(SelTemplateViewTitleName),
    typeof(string),
    typeof(DetailBrowserViewModel));

        public string SelTemplateViewTitleName
        {
            get { return (string)GetValue(SelTemplateViewTitleNameProperty); }
            set { SetValue(SelTemplateViewTitleNameProperty, value); }
        }

        /// <summary>
        /// Destination project chosen in the settings. A change of value opens that project in
        /// Revit and replaces destinationDoc, which every sheet, viewport and drafting view query
        /// here reads.
        /// </summary>
        public static readonly DependencyProperty SelDestinationProjectProperty =
    DependencyProperty.Register(
        nameof(SelDestinationProject),
        typeof(RevitProjectFile),
        typeof(DetailBrowserViewModel),
        new FrameworkPropertyMetadata(OnSelDestinationProjectChanged));

        public RevitProjectFile SelDestinationProject
        {
            get { return (RevitProjectFile)GetValue(SelDestinationProjectProperty); }
            set { SetValue(SelDestinationProjectProperty, value); }
        }

        /// <summary>
        /// Does not use e.NewValue. Instead it reads the detail settings again from sourceDoc and
        /// lspecFile, lets DetailSettingTools open and activate the destination project, and stores
        /// the returned document as destinationDoc.
        /// </summary>
        private static void OnSelDestinationProjectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnSelDestinationProjectChanged)}");
            var dbvm = (DetailBrowserViewModel)d;
            // This UIDocument over sourceDoc is built only to reach the Revit application object,
            // which opening the destination needs.
            UIDocument uid = new UIDocument(dbvm.sourceDoc);
            var detailSetting = DetailSettingTools.GetDetailSettingsViewModel(dbvm.sourceDoc, dbvm.lspecFile);
            Document dest = DetailSettingTools.OpenAndActivateDestinationProject(uid.Application, dbvm.lspecFile, detailSetting);
            dbvm.destinationDoc = dest;
        }

        /// <summary>
        /// When this is set to true, both the coercion callback and the change callback run the
        /// view sync, so only the active view stays checked. Setting it to false leaves the
        /// checklist unchanged.
        /// </summary>
        public static readonly DependencyProperty ActiveViewOnlyProperty =
          DependencyProperty.Register(
              nameof(ActiveViewOnly),
              typeof(bool),
              typeof(DetailBrowserViewModel),
              new FrameworkPropertyMetadata(OnActiveViewOnlyChanged, CoerceOnActiveViewOnlyChanged));

        public bool ActiveViewOnly
        {
            get { return (bool)GetValue(ActiveViewOnlyProperty); }
            set { SetValue(ActiveViewOnlyProperty, value); }
        }

        /// <summary>
        /// Single selected bubble. Bubble commands are disabled only when this is null and
        /// SelDetailBubbles is empty.
        /// </summary>
        public static readonly DependencyProperty SelDetailBubbleProperty =
 DependencyProperty.Register(
     nameof(SelDetailBubble),
     typeof(DetailBubbleModel),
     typeof(DetailBrowserViewModel));

        public DetailBubbleModel SelDetailBubble
        {
            get { return (DetailBubbleModel)GetValue(SelDetailBubbleProperty); }
            set { SetValue(SelDetailBubbleProperty, value); }
        }

        /// <summary>
        /// Multi-selection of bubbles that SelectBubbles, ShowBubbles and RemoveSelBubbles work on.
        /// </summary>
        public static readonly DependencyProperty SelDetailBubblesProperty =
DependencyProperty.Register(
nameof(SelDetailBubbles),
typeof(ObservableCollection<DetailBubbleModel>),
typeof(DetailBrowserViewModel));

        public ObservableCollection<DetailBubbleModel> SelDetailBubbles
        {
            get { return (ObservableCollection<DetailBubbleModel>)GetValue(SelDetailBubblesProperty); }
            set { SetValue(SelDetailBubblesProperty, value); }
        }

        /// <summary>
        /// Bubbles read from sourceDoc at the start of each RefreshDetails. The list passed to the
        /// detail and error queries is a copy taken from it.
        /// </summary>
        public static readonly DependencyProperty MasterBubblesProperty =
DependencyProperty.Register(
    nameof(MasterBubbles),
    typeof(ObservableCollection<AnnotationSymbol>),
    typeof(DetailBrowserViewModel));

        public ObservableCollection<AnnotationSymbol> MasterBubbles
        {
            get { return (ObservableCollection<AnnotationSymbol>)GetValue(MasterBubblesProperty); }
            set { SetValue(MasterBubblesProperty, value); }
        }

        /// <summary>
        /// Explains the first failed setting check from IsSettingGood and is empty after a passing
        /// check. Search and Apply show it in a message box.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty =
    DependencyProperty.Register(
        nameof(ErrorMessage),
        typeof(string),
        typeof(DetailBrowserViewModel));

        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        /// <summary>
        /// Viewports on the detail sheets of destinationDoc, reloaded by RefreshViewPorts just
        /// before details are selected or shown.
        /// </summary>
        public static readonly DependencyProperty MasterViewportsProperty =
DependencyProperty.Register(
nameof(MasterViewports),
typeof(ObservableCollection<Viewport>),
typeof(DetailBrowserViewModel));

        public ObservableCollection<Viewport> MasterViewports
        {
            get { return (ObservableCollection<Viewport>)GetValue(MasterViewportsProperty); }
            set { SetValue(MasterViewportsProperty, value); }
        }

        #endregion

        /// <summary>
        /// Shared handler whose request field each command overwrites with the requested operation
        /// before raising m_ExEvent.
        /// </summary>
        public DetailBrowserHandler m_Handler;

        /// <summary>
        /// External event raised by every Revit-bound command. Raising it asks Revit to call the
        /// handler later in a valid API context, so the commands return before the work is done.
        /// </summary>
        public ExternalEvent m_ExEvent;

        /// <summary>
        /// The collections are created before ShowAllViews and ShowAllConditions are set, because
        /// their callbacks read Views and would fail on null. Setting ShowAllConditions to true
        /// cascades true into all seven condition flags, so the first refresh keeps every category.
        /// </summary>
        public DetailBrowserViewModel(Document sourceDoc, Document destinationDoc, DetailBrowserHandler handler, ExternalEvent exEvent)
        {
            this.sourceDoc = sourceDoc;
            this.destinationDoc = destinationDoc;
            m_Handler = handler;
            m_ExEvent = exEvent;
            // Settings source passed to every DetailSettingTools lookup in this class.
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.sourceDoc);
            SelDetails = new ObservableCollection<ViewDraftingModel>();
            SelDetailBubbles = new ObservableCollection<DetailBubbleModel>();
            Details = new ObservableCollection<ViewDraftingModel>();
            this.Views = new ObservableCollection<ViewModel>();
            MasterBubbles = new ObservableCollection<AnnotationSymbol>();
            MasterViewports = new ObservableCollection<Viewport>();
            // Both ShowAllViews callbacks return early here because Views is still empty.
            ShowAllViews = true;
            ShowAllConditions = true;
            // With bad settings nothing is loaded, and the lists stay empty until Refresh, Search
            // or Apply runs.
            if (IsSettingGood())
                RefreshDetailBrowser();

            // False is already the default, so the coercion callback does nothing and the
            // checklist is left alone.
            ActiveViewOnly = false;
            SearchDetail = "";
        }

        #region Command

        /// <summary>
        /// Each command getter builds a new RelayCommand on every read, and the execute and
        /// can-execute pairs below all follow this shape.
        /// </summary>
        public ICommand RemoveBubbleWithinSelDetailCommand
        {
            get
            {
                return new RelayCommand(RemoveBubbleWithinSelDetailCommand_Execute, RemoveBubbleWithinSelDetailCommand_CanExecute);
            }
        }

        /// <summary>
        /// Enabled when at least one detail is selected, either in SelDetails or as SelDetail.
        /// </summary>
        private bool RemoveBubbleWithinSelDetailCommand_CanExecute(object obj)
        {
            if (!SelDetails.Any() && SelDetail == null)
                return false;

            return true;
        }

        private void RemoveBubbleWithinSelDetailCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RemoveBubbleWithinSelDetailCommand_Execute)}");
            // Only records which operation was asked for; the handler performs the removal when
            // Revit calls it through the external event.
            m_Handler.request = DetailBrowserRequest.RemoveBubbleWithinSelDetail;
            m_ExEvent.Raise();
        }

        public ICommand EditBubbleWithinSelDetailCommand
        {
            get
            {
                return new RelayCommand(EditBubbleWithinSelDetailCommand_Execute, EditBubbleWithinSelDetail_CanExecute);
            }
        }

        /// <summary>
        /// Enabled only for a single detail that has bubbles. More than one entry in SelDetails, or
        /// no SelDetail, disables it.
        /// </summary>
        private bool EditBubbleWithinSelDetail_CanExecute(object obj)
        {
            if (SelDetails.Count > 1 || SelDetail == null)
                return false;

            if (!SelDetail.DetailBubbles.Any())
                return false;

            return true;
        }

        private void EditBubbleWithinSelDetailCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(EditBubbleWithinSelDetailCommand_Execute)}");
            WaitingForRevit = true;
            if (SelDetails == null)
                return;

            m_Handler.request = DetailBrowserRequest.EditBubbleWithinSelDetail;
            m_ExEvent.Raise();
        }

        public ICommand SelectBubblesCommand
        {
            get
            {
                return new RelayCommand(SelectBubblesCommand_Execute, SelectBubblesCommand_CanExecute);
            }
        }

        /// <summary>
        /// Same enabling rule as the other bubble commands: some bubble must be selected.
        /// </summary>
        private bool SelectBubblesCommand_CanExecute(object obj)
        {
            if (!SelDetailBubbles.Any() && SelDetailBubble == null)
                return false;

            return true;
        }

        private void SelectBubblesCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SelectBubblesCommand_Execute)}");
            m_Handler.request = DetailBrowserRequest.SelectBubble;
            m_ExEvent.Raise();
        }

        public ICommand ShowBubblesCommand
        {
            get
            {
                return new RelayCommand(ShowBubblesCommand_Execute, ShowBubblesCommand_CanExecute);
            }
        }

        private bool ShowBubblesCommand_CanExecute(object obj)
        {
            if (!SelDetailBubbles.Any() && SelDetailBubble == null)
                return false;

            return true;
        }

        private void ShowBubblesCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(ShowBubblesCommand_Execute)}");
            m_Handler.request = DetailBrowserRequest.ShowBubble;
            m_ExEvent.Raise();
        }

        public ICommand EditBubblesCommand
        {
            get
            {
                return new RelayCommand(EditBubblesCommand_Execute, EditBubblesCommand_CanExecute);
            }
        }

        private bool EditBubblesCommand_CanExecute(object obj)
        {
            if (!SelDetailBubbles.Any() && SelDetailBubble == null)
                return false;

            return true;
        }

        private void EditBubblesCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(EditBubblesCommand_Execute)}");
            WaitingForRevit = true;
            if (SelDetailBubbles == null)
                return;

            m_Handler.request = DetailBrowserRequest.EditBubble;
            m_ExEvent.Raise();
        }

        public ICommand RemoveBubblesCommand
        {
            get
            {
                return new RelayCommand(RemoveBubblesCommand_Execute, RemoveBubblesCommand_CanExecute);
            }
        }

        private bool RemoveBubblesCommand_CanExecute(object obj)
        {
            if (!SelDetailBubbles.Any() && SelDetailBubble == null)
                return false;

            return true;
        }

        private void RemoveBubblesCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RemoveBubblesCommand_Execute)}");
            m_Handler.request = DetailBrowserRequest.RemoveBubble;
            m_ExEvent.Raise();
        }

        public ICommand SearchCommand
        {
            get
            {
                return new RelayCommand(_ => SearchCommand_Execute(), SearchCommand_CanExecute);
            }
        }

        private bool SearchCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Unlike RefreshCommand, it does not re-read the selected settings properties or rebuild
        /// Views. It checks the settings, shows ErrorMessage on failure, and otherwise re-runs
        /// RefreshDetails with the current filters.
        /// </summary>
        private void SearchCommand_Execute()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SearchCommand_Execute)}");
            if (!IsSettingGood())
            {
                MessageBox.Show(ErrorMessage, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            RefreshDetails();
        }

        public ICommand ApplyCommand
        {
            get
            {
                return new RelayCommand(_ => ApplyCommand_Execute(), ApplyCommand_CanExecute);
            }
        }

        private bool ApplyCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Same steps as SearchCommand_Execute: validate the settings, then run RefreshDetails.
        /// </summary>
        private void ApplyCommand_Execute()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(ApplyCommand_Execute)}");
            if (!IsSettingGood())
            {
                MessageBox.Show(ErrorMessage, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            RefreshDetails();
        }

        public ICommand ViewClickCommand
        {
            get
            {
                return new RelayCommand(ViewClickCommand_Execute, ViewClickCommand_CanExecute);
            }
        }

        private bool ViewClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Shared by both master switches. It is set just before a callback turns ShowAllViews or
        /// ShowAllConditions off on the user's behalf, so the master's change callback skips
        /// copying false to its children. Whichever callback sees it first clears it.
        /// </summary>
        private bool isPartialSelection = false;
        /// <summary>
        /// Runs after a view checkbox is clicked. While ShowAllViews is on, the first unchecked
        /// view turns it off, and because isPartialSelection is set, OnShowAllViewsChanged leaves
        /// the other views checked. Example: views A, B and C are all checked and the user unchecks
        /// B; ShowAllViews becomes false while A and C stay checked. When ShowAllViews is already
        /// off nothing happens, so checking every view again does not turn it back on.
        /// </summary>
        private void ViewClickCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(ViewClickCommand_Execute)}");
            if (!ShowAllViews)
                return;

            foreach (var vm in Views)
            {
                if (vm.IsChecked == false)
                {
                    isPartialSelection = true;
                    ShowAllViews = false;
                    break;
                }
            }
        }

        public ICommand SelectDetailsCommand
        {
            get
            {
                return new RelayCommand(SelectDetailsCommand_Execute, SelectDetailsCommand_CanExecute);
            }
        }

        /// <summary>
        /// Enabled when SelDetails has items or SelDetail is set.
        /// </summary>
        private bool SelectDetailsCommand_CanExecute(object obj)
        {
            if (!SelDetails.Any() && SelDetail == null)
                return false;

            return true;
        }

        private void SelectDetailsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SelectDetailsCommand_Execute)}");
            m_Handler.request = DetailBrowserRequest.SelectDetail;
            m_ExEvent.Raise();
        }

        public ICommand ShowDetailsCommand
        {
            get
            {
                return new RelayCommand(ShowDetailsCommand_Execute, ShowDetailsCommand_CanExecute);
            }
        }

        private bool ShowDetailsCommand_CanExecute(object obj)
        {
            if (!SelDetails.Any() && SelDetail == null)
                return false;

            return true;
        }

        private void ShowDetailsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(ShowDetailsCommand_Execute)}");
            m_Handler.request = DetailBrowserRequest.ShowDetail;
            m_ExEvent.Raise();
        }

        public ICommand RefreshCommand
        {
            get
            {
                return new RelayCommand(RefreshCommand_Execute, RefreshCommand_CanExecute);
            }
        }

        private bool RefreshCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Full reload: the settings selections first, then the details, then the view checklist.
        /// </summary>
        private void RefreshCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RefreshCommand_Execute)}");
            RefreshDetailBrowser();
        }

        #endregion

        #region Method

        /// <summary>
        /// Checks the reference project, the template sheet and the template view title, in that
        /// order, and reports only the first failure in ErrorMessage. Example: with a valid
        /// reference project but no template sheet, ErrorMessage gets the template sheet text and
        /// the method returns false without checking the view title.
        /// </summary>
        private bool IsSettingGood()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(IsSettingGood)}");
            bool isSettingBad = false;
            DetailSettingsViewModel dsvm = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            ErrorMessage = "";
            if (!DetailSettingTools.IsSelReferenceProjectGood(sourceDoc, lspecFile))
            {
                ErrorMessage = "Please check detail reference project.";
                isSettingBad = true;
            }
            else if (dsvm.SelTemplateSheet == null)
            {
                ErrorMessage = "Please check detail template sheet.";
                isSettingBad = true;
            }
            else if (dsvm.SelTemplateViewTitle == null)
            {
                ErrorMessage = "Please check detail template view title.";
                isSettingBad = true;
            }

            return !isSettingBad;
        }

        /// <summary>
        /// Document that the bubbles and the active view are read from; it is assigned only in the
        /// constructor.
        /// </summary>
        private Document sourceDoc;

        /// <summary>
        /// Project holding the detail sheets, viewports and drafting views; it is replaced whenever
        /// SelDestinationProject changes.
        /// </summary>
        private Document destinationDoc;

        private string lspecFile;

        /// <summary>
        /// The order matters. Setting SelDestinationProject may replace destinationDoc, which
        /// RefreshDetails then queries. RefreshViews builds the checklist from the Details that
        /// RefreshDetails has just produced.
        /// </summary>
        public void RefreshDetailBrowser()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RefreshDetailBrowser)}");
            SelReferenceProject = DetailSettingTools.GetSelReferenceProject(sourceDoc, lspecFile);
            SelTemplateSheet = DetailSettingTools.GetSelTemplateSheet(sourceDoc, lspecFile);
            SelTemplateViewTitle = DetailSettingTools.GetSelTemplateViewTitle(sourceDoc, lspecFile);
            SelDestinationProject = DetailSettingTools.GetSelDestinationProjectFile(sourceDoc, lspecFile);
            RefreshDetails();
            RefreshViews();
        }

        /// <summary>
        /// Reloads MasterViewports from the detail sheets of destinationDoc, so that selecting and
        /// showing details use current viewport ids.
        /// </summary>
        private void RefreshViewPorts()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RefreshViewPorts)}");
            DetailSettingsViewModel dsvm = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            List<ViewSheet> referenceProjectSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, dsvm);
            var projectViewports = DetailSettingTools.GetViewPortsInSheets(destinationDoc, referenceProjectSheets);
            MasterViewports = new ObservableCollection<Viewport>(projectViewports);
        }

        /// <summary>
        /// Rebuilds Details in a fixed pipeline: gather entries, merge error entries, sync the
        /// active view, strip bubbles from unchecked views, apply the search text, mark errors,
        /// then filter by condition. Marking must come before filtering, because the no-errors
        /// category relies on HasErrors. The entries' DetailBubbles lists are edited in place.
        /// </summary>
        public void RefreshDetails()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RefreshDetails)}");
            // Read fresh from sourceDoc on every run, so bubbles added or deleted since the last
            // refresh are reflected.
            this.MasterBubbles = new ObservableCollection<AnnotationSymbol>(DetailSettingTools.GetDetailBubbles(sourceDoc, true));
            var bubbles = MasterBubbles.ToList();
            // Details in destinationDoc matched to the source bubbles. They are copied into a new
            // list, so the later RemoveAll and AddRange calls work on that copy.
            List<ViewDraftingModel> detailsInProject = new List<ViewDraftingModel>(DetailSettingTools.GetDetailsWithAssociatedAssignedBubbles(destinationDoc, bubbles, this.sourceDoc));
            // Entries built from viewports on the detail sheets are appended, so the error checks
            // below see them together with the regular entries.
            List<ViewDraftingModel> errorDetails = GetErrorDetails(bubbles);
            if (errorDetails.Any())
                detailsInProject.AddRange(errorDetails);

            // Both syncs run before the view filter. With ActiveViewOnly on, this means only the
            // active view is checked when the filter reads Views.
            SyncSearchCopeWithActiveView();
            this.SyncViewsWithActiveView();

            if (this.Views != null && this.Views.Any())
            {
                // Deferred query, re-evaluated for each bubble tested below; it reads IsChecked at
                // that moment and counts null as unchecked.
                var singleOwningViews = this.Views
     .Where(vm => vm.IsChecked ?? false)
     .Select(vm => vm.ViewTitle);

                List<ViewDraftingModel> detailsToDelete = new List<ViewDraftingModel>();

                // Example: a detail with bubbles owned by views A and B, with only A checked,
                // keeps its A bubble. If only C is checked, both bubbles go and the detail is
                // dropped. A detail that starts with no bubbles has nothing removed, so it is
                // never dropped here.
                foreach (ViewDraftingModel detail in detailsInProject)
                {
                    // Filter bubbles that have different owning views
                    var bubblesToRemove = detail.DetailBubbles
                        .Where(dbm => dbm.AnnoSymOwnerView != null && !singleOwningViews.Contains(dbm.AnnoSymOwnerView.ViewTitle))
                        .ToList();

                    // ToList above snapshots the bubbles to remove, so removing them from
                    // DetailBubbles inside the loop is allowed. The emptiness check after each
                    // removal adds a detail at most once, because a detail only becomes empty at
                    // its last removal.
                    foreach (var bubbleToRemove in bubblesToRemove)
                    {
                        detail.DetailBubbles.Remove(bubbleToRemove);

                        // If this detail has no bubbles left, mark it for deletion
                        if (!detail.DetailBubbles.Any())
                            detailsToDelete.Add(detail);
                    }
                }

                // Remove the details that have no remaining bubbles
                detailsInProject.RemoveAll(vdm => detailsToDelete.Contains(vdm));
            }

            // Case-insensitive containment: a search for "wall" keeps "Exterior Wall Section".
            if (!string.IsNullOrEmpty(this.SearchDetail) && this.SearchDetail != "")
                detailsInProject.RemoveAll(vdm => !vdm.ViewDraftingName.ToLower().Contains(this.SearchDetail.ToLower()));

            // MarkErrors can also replace the entries named "Invalid View Drafting", so it runs
            // before the condition filter, which reads HasErrors.
            MarkErrors(detailsInProject);
            FilterDetailsByConditions(detailsInProject);

            // A new collection is assigned so that bindings pick up the replaced property.
            Details = new ObservableCollection<ViewDraftingModel>(detailsInProject);
        }

        /// <summary>
        /// Four passes that only set HasErrors, except the first, which also rewrites invalid-name
        /// entries. The condition filter later recomputes the categories to set the Condition
        /// texts.
        /// </summary>
        private void MarkErrors(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(MarkErrors)}");
            MarkErrorsBecauseOfInvalidViewName(detailsInProject);
            MarkErrorsBecauseOfDetailsNotOnSheet(detailsInProject);
            MarkErrorsBecauseOfDetailsNotExistInReferenceProject(detailsInProject);
            MarkErrorsBecauseOfDetailBubbleDataMismatch(detailsInProject);
        }

        /// <summary>
        /// Flags each entry that GetDetailsWithDetailBubbleDataMismatch returns. That method
        /// already sets HasErrors itself, so this loop repeats the flag.
        /// </summary>
        private void MarkErrorsBecauseOfDetailBubbleDataMismatch(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(MarkErrorsBecauseOfDetailBubbleDataMismatch)}");
            var detailsWithBubbleDataMismatch = GetDetailsWithDetailBubbleDataMismatch(detailsInProject);

            foreach (var vdm in detailsWithBubbleDataMismatch)
            {
                vdm.HasErrors = true;
            }
        }

        /// <summary>
        /// Runs GetDetailsNotOnSheet both ways. False finds entries whose drafting view exists but
        /// is off the detail sheets, and true finds entries with no drafting view of that name.
        /// </summary>
        private void MarkErrorsBecauseOfDetailsNotOnSheet(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(MarkErrorsBecauseOfDetailsNotOnSheet)}");
            var detailsNotOnSheet = GetDetailsNotOnSheet(detailsInProject, false);

            foreach (var vdm in detailsNotOnSheet)
            {
                vdm.HasErrors = true;
            }

            foreach (var vdm in GetDetailsNotOnSheet(detailsInProject, true))
            {
                vdm.HasErrors = true;
            }
        }

        /// <summary>
        /// Flags entries with bubbles whose names have no drafting view in the linked reference
        /// project.
        /// </summary>
        private void MarkErrorsBecauseOfDetailsNotExistInReferenceProject(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(MarkErrorsBecauseOfDetailsNotExistInReferenceProject)}");
            var detailsInExtProject = GetDetailsNotExistInReferenceProject(detailsInProject);

            foreach (var vdm in detailsInExtProject)
            {
                vdm.HasErrors = true;
            }
        }

        /// <summary>
        /// Replaces every entry named "Invalid View Drafting" with the regrouped, error-flagged
        /// entries from GetDetailsWithInvalidName, which end up at the end of the list.
        /// </summary>
        private void MarkErrorsBecauseOfInvalidViewName(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(MarkErrorsBecauseOfInvalidViewName)}");
            var detailsInvalidViewNames = GetDetailsWithInvalidName(detailsInProject);

            foreach (var vdm in detailsInvalidViewNames)
            {
                vdm.HasErrors = true;
            }

            detailsInProject.RemoveAll(vdm => vdm.ViewDraftingName == "Invalid View Drafting");
            detailsInProject.AddRange(detailsInvalidViewNames!);
        }

        /// <summary>
        /// Regroups the bubbles of the first entry named "Invalid View Drafting" by DetailId,
        /// making one new entry per id, named after it, in ascending id order. Bubbles of any later
        /// entries with that name are not included. Example: bubbles with DetailIds D2, D1 and D2
        /// yield an entry D1 with one bubble and an entry D2 with two. No such entry gives an empty
        /// list.
        /// </summary>
        private List<ViewDraftingModel> GetDetailsWithInvalidName(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetDetailsWithInvalidName)}");
            var detailsWithInvalidName = detailsInProject.Where(vdm => vdm.ViewDraftingName == "Invalid View Drafting");

            List<ViewDraftingModel> returnVal = new List<ViewDraftingModel>();
            if (detailsWithInvalidName.FirstOrDefault() != null)
            {
                var grouped = detailsWithInvalidName.FirstOrDefault().DetailBubbles.GroupBy(vdm => vdm.DetailId, (GroupName, a) => new { GroupName, detailBubbleViews = a }).OrderBy(a => a.GroupName);
                foreach (var group in grouped)
                {
                    var vdm = new ViewDraftingModel
                    {
                        ViewDraftingName = group.GroupName,
                    };

                    foreach (var det in group.detailBubbleViews)
                    {
                        vdm.DetailBubbles.Add(det);
                    }

                    returnVal.Add(vdm);
                }
            }

            return returnVal;
        }

        /// <summary>
        /// Finds entries that are not among the details placed on the detail sheets of
        /// destinationDoc and that have a name and at least one bubble. With
        /// checkDetailNotCollected false it keeps those whose drafting view exists in
        /// destinationDoc; with true it keeps those with no drafting view of that name. Returns an
        /// empty list when destinationDoc is null.
        /// </summary>
        private List<ViewDraftingModel> GetDetailsNotOnSheet(List<ViewDraftingModel> detailsInProject, bool checkDetailNotCollected = false)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetDetailsNotOnSheet)}");
            if (destinationDoc == null)
                return new List<ViewDraftingModel>();

            List<ViewDraftingModel> detailsNotOnSheet = new List<ViewDraftingModel>();
            DetailSettingsViewModel dsvm = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            List<ViewSheet> referenceProjectSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, dsvm);
            List<ViewSheet> eligibleNewSheets = new List<ViewSheet>();
            foreach (var sheet in referenceProjectSheets)
            {
                // Sheets with an invalid id are left out of the set whose details count as placed.
                if (sheet.Id == ElementId.InvalidElementId)
                    continue;

                var referenceProjectSheet = (ViewSheet)sheet;
                eligibleNewSheets.Add(referenceProjectSheet);
            }

            List<ViewDraftingModel> detailsInReferenceProject = DetailSettingTools.GetExistingDetails(destinationDoc, eligibleNewSheets);
            // Except compares through ViewDraftingModelComparer and yields each distinct entry
            // once, so entries found on the sheets drop out.
            var excludedViewDraftingItems = detailsInProject.Except(detailsInReferenceProject, new ViewDraftingModelComparer());
            FilteredElementCollector userSelectedCollector = new FilteredElementCollector(destinationDoc);
            userSelectedCollector.OfClass(typeof(ViewDrafting));
            foreach (var itemFromUserSelectedCollection in excludedViewDraftingItems)
            {
                // Entries with an empty name form the non-assigned bubble category and are skipped
                // here.
                if (itemFromUserSelectedCollection.ViewDraftingName == "")
                    continue;

                // Drafting views are matched by exact, case-sensitive name.
                IEnumerable<ViewDrafting> item = userSelectedCollector.Select(vd => (ViewDrafting)vd).Where(vd => vd.Name == itemFromUserSelectedCollection.ViewDraftingName);
                if (!checkDetailNotCollected)
                {
                    if (item.Any() && itemFromUserSelectedCollection.DetailBubbles.Any())
                        detailsNotOnSheet.Add(itemFromUserSelectedCollection);
                }
                else if (!item.Any() && itemFromUserSelectedCollection.DetailBubbles.Any())
                {
                    detailsNotOnSheet.Add(itemFromUserSelectedCollection);
                }
            }

            return detailsNotOnSheet;
        }

        /// <summary>
        /// Compares entry names against drafting views in the linked reference project. Returns an
        /// empty list when no reference project is selected or when ProjectTools cannot get the
        /// link's document. Otherwise it keeps named entries with bubbles that have no drafting
        /// view of the same name there.
        /// </summary>
        private List<ViewDraftingModel> GetDetailsNotExistInReferenceProject(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetDetailsNotExistInReferenceProject)}");
            List<ViewDraftingModel> detailsNotInRefProj = new List<ViewDraftingModel>();
            var dsvm = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            var selReferenceProject = DetailSettingTools.GetSelReferenceProject(sourceDoc, lspecFile);
            Document refProj = sourceDoc;
            if (selReferenceProject != null)
            {
                var doc = ProjectTools.GetDocumentFromRevitLink(sourceDoc, selReferenceProject);
                if (doc!= null)
                    refProj = doc;
                else
                    return detailsNotInRefProj;

                FilteredElementCollector userSelectedCollector = new FilteredElementCollector(refProj);
                userSelectedCollector.OfClass(typeof(ViewDrafting));
                foreach (var item in detailsInProject)
                {
                    if (item.ViewDraftingName == "")
                        continue;

                    IEnumerable<ViewDrafting> details = userSelectedCollector.Select(vd => (ViewDrafting)vd).Where(vd => vd.Name == item.ViewDraftingName);
                    if (!details.Any() && item.DetailBubbles.Any())
                    {
                        detailsNotInRefProj.Add(item);
                    }
                }
            }

            return detailsNotInRefProj;
        }

        /// <summary>
        /// Entries with an empty ViewDraftingName; the no-errors filter excludes these as well.
        /// </summary>
        private List<ViewDraftingModel> GetNonAssignedBubbles(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetNonAssignedBubbles)}");
            List<ViewDraftingModel> nonAssignedBubbles = new List<ViewDraftingModel>();
            foreach (var detail in detailsInProject)
            {
                if (detail.ViewDraftingName == "")
                    nonAssignedBubbles.Add(detail);
            }

            return nonAssignedBubbles;
        }

        /// <summary>
        /// Entries whose DetailBubbles list is empty. The view filter in RefreshDetails drops
        /// entries it empties, so only entries that had no bubbles to begin with reach here.
        /// </summary>
        private List<ViewDraftingModel> GetNonAssignedDetails(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetNonAssignedDetails)}");
            List<ViewDraftingModel> nonAssignedDetails = new List<ViewDraftingModel>();
            foreach (var detail in detailsInProject)
            {
                if (!detail.DetailBubbles.Any())
                    nonAssignedDetails.Add(detail);
            }

            return nonAssignedDetails;
        }

        /// <summary>
        /// Walks every viewport on the detail sheets of destinationDoc, skipping any that lack one
        /// of the three parameters, and finds the first entry named like the viewport's view. Each
        /// of that entry's bubbles is compared by its ViewPortNumber and SheetNumber parameters.
        /// The first difference flags the entry, adds it once and stops the comparison. Example: a
        /// viewport with Detail Number 5 on sheet A-501, and a bubble reading 5 and A-502, flags
        /// the entry.
        /// </summary>
        private List<ViewDraftingModel> GetDetailsWithDetailBubbleDataMismatch(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetDetailsWithDetailBubbleDataMismatch)}");
            List<ViewDraftingModel> returnVal = new List<ViewDraftingModel>();
            DetailSettingsViewModel dsvm = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            List<ViewSheet> referenceProjectSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, dsvm);
            var projectViewports = DetailSettingTools.GetViewPortsInSheets(destinationDoc, referenceProjectSheets);
            foreach (var viewPort in projectViewports)
            {
                var checkIfIsMismatched = false;
                // Parameters are looked up by display name and compared as value strings, so the
                // comparison is textual.
                var viewTitle = viewPort.LookupParameter("View Name");
                var viewPortNum = viewPort.LookupParameter("Detail Number");
                var sheetNum = viewPort.LookupParameter("Sheet Number");

                if (viewTitle == null || viewPortNum == null || sheetNum == null)
                    continue;

                // Only the first entry with the viewport's view name is checked.
                var vdm = detailsInProject.Where(vdm => vdm.ViewDraftingName == viewTitle.AsValueString()).FirstOrDefault();
                if (vdm == null)
                    continue;

                foreach (var detailbubble in vdm.DetailBubbles)
                {
                    // if bubble is already flagged as having an error don't go into this foreach again
                    if (checkIfIsMismatched)
                        break;

                    var bubbleSheetNum = detailbubble.AnnoSym.LookupParameter("SheetNumber");
                    var bubbleViewportName = detailbubble.AnnoSym.LookupParameter("ViewPortNumber");
                    if (viewPortNum.AsValueString() != bubbleViewportName.AsValueString() || sheetNum.AsValueString() != bubbleSheetNum.AsValueString())
                    {
                        vdm.HasErrors = true;
                        checkIfIsMismatched = true;
                        returnVal.Add(vdm);
                    }
                }
            }

            return returnVal;
        }

        /// <summary>
        /// Keeps the union of the enabled categories, checked in a fixed order. An entry matched by
        /// several categories keeps the Condition text of the first one that took it, because later
        /// categories skip entries already kept. The list is then rewritten in that category order,
        /// and with every flag off it ends up empty. Example: an entry with no bubbles and an empty
        /// name, with both non-assigned flags on, is labelled "Non-assigned bubble." because that
        /// category comes first.
        /// </summary>
        private void FilterDetailsByConditions(List<ViewDraftingModel> details)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(FilterDetailsByConditions)}");
            List<ViewDraftingModel> detailsToRemain = new List<ViewDraftingModel>();

            if (NoErrorsDetected)
            {
                var normalViews = details.Where(vdm => vdm.HasErrors != true && vdm.ViewDraftingName != "" && vdm.DetailBubbles.Any()).ToList();
                foreach (var view in normalViews)
                {
                    if (!detailsToRemain.Contains(view))
                    {
                        // Entries without errors get an empty Condition text.
                        view.Condition = "";
                        detailsToRemain.Add(view);
                    }
                }
            }

            if (BubbleDataMismatch)
            {
                foreach (var detailWithDetailBubbleDataMismatch in GetDetailsWithDetailBubbleDataMismatch(details))
                {
                    if (!detailsToRemain.Contains(detailWithDetailBubbleDataMismatch))
                    {
                        detailWithDetailBubbleDataMismatch.Condition = "Detail bubble sheet number and/or viewport number do not match the actual sheet.";
                        detailsToRemain.Add(detailWithDetailBubbleDataMismatch);
                    }
                }
            }

            if (NonAssignedBubble)
            {
                foreach (var nonAssignedBubble in GetNonAssignedBubbles(details))
                {
                    if (!detailsToRemain.Contains(nonAssignedBubble))
                    {
                        nonAssignedBubble.Condition = "Non-assigned bubble.";
                        detailsToRemain.Add(nonAssignedBubble);
                    }
                }
            }

            if (NonAssignedDetail)
            {
                foreach (var nonAssignedDetail in GetNonAssignedDetails(details))
                {
                    if (!detailsToRemain.Contains(nonAssignedDetail))
                    {
                        nonAssignedDetail.Condition = "Non-assigned detail.";
                        detailsToRemain.Add(nonAssignedDetail);
                    }
                }
            }

            if (DetailCollectedNotOnSheet)
            {
                foreach (var detailNotOnSheet in GetDetailsNotOnSheet(details, false))
                {
                    if (!detailsToRemain.Contains(detailNotOnSheet))
                    {
                        detailNotOnSheet.Condition = "Assigned detail has been collected but is not on a sheet.";
                        detailsToRemain.Add(detailNotOnSheet);
                    }
                }
            }

            if (AssignedDetailNotCollected)
            {
                foreach (var detailNotCollected in GetDetailsNotOnSheet(details, true))
                {
                    if (!detailsToRemain.Contains(detailNotCollected))
                    {
                        detailNotCollected.Condition = "Assigned detail has not been collected (no drafting view for the detail).";
                        detailsToRemain.Add(detailNotCollected);
                    }
                }
            }

            if (AssignedDetailNotInReferenceProject)
            {
                foreach (var detailNotOnSheet in GetDetailsNotExistInReferenceProject(details))
                {
                    if (!detailsToRemain.Contains(detailNotOnSheet))
                    {
                        detailNotOnSheet.Condition = "Assigned detail does not exist in the reference project.";
                        detailsToRemain.Add(detailNotOnSheet);
                    }
                }
            }

            details.Clear();
            details.AddRange(detailsToRemain);
        }

        /// <summary>
        /// Viewports on the detail sheets of destinationDoc, chosen with the given bubbles, turned
        /// into entries that RefreshDetails appends.
        /// </summary>
        private List<ViewDraftingModel> GetErrorDetails(List<AnnotationSymbol> bubbles)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetErrorDetails)}");
            DetailSettingsViewModel dsvm = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            List<ViewSheet> referenceProjectSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, dsvm);
            List<Viewport> viewports = DetailSettingTools.GetViewPortsInSheets(destinationDoc, referenceProjectSheets, bubbles);
            return DetailSettingTools.GetExistingDetails(destinationDoc, viewports, true);
        }

        /// <summary>
        /// Builds one checklist entry per owner view title, taken from the first bubble with that
        /// title and sorted by title. It is built from the filtered Details, and the views that are
        /// not checked are kept. An empty Details leaves the previous list in place.
        /// </summary>
        private void RefreshViews()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RefreshViews)}");
            if (!Details.Any())
                return;
            var grouped = Details.SelectMany(vdm => vdm.DetailBubbles)
                     .Where(dbm => dbm.AnnoSymOwnerView != null)
                     .GroupBy(dbm => dbm.AnnoSymOwnerView.ViewTitle, (GroupName, a) => new { GroupName, detailBubbleViews = a })
                     .OrderBy(a => a.GroupName);

            // Entries whose IsChecked is false or null are carried over as the same objects.
            // Groups whose title matches one of them are skipped, so no title appears twice. Only
            // checked entries are rebuilt from the new groups, and an unchecked view stays listed
            // even when it no longer owns a displayed bubble.
            var uncheckedViews = this.Views.Where(vm => vm.IsChecked != true).ToList();
            this.Views = new ObservableCollection<ViewModel>(
       grouped.Where(group => !uncheckedViews.Any(vm => vm.ViewTitle == group.GroupName))
              .Select(group => group.detailBubbleViews.First().AnnoSymOwnerView)
              .Concat(uncheckedViews).OrderBy(vm => vm.ViewTitle));

            // Called directly because ShowAllViews itself does not change here. When it is true
            // and no partial selection is pending, every entry in the rebuilt list is checked.
            CoerceOnShowAllViewsChanged(this, ShowAllViews);
        }

        /// <summary>
        /// Gathers the ids of bubbles still valid in the model, activates doc by its path and
        /// replaces the Revit selection with them. With no valid bubble, the selection ends up
        /// empty.
        /// </summary>
        public void SelectBubbles(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SelectBubbles)}");
            UIDocument uid = new UIDocument(doc);
            var elIds = new List<ElementId>();
            if (SelDetailBubbles == null)
                return;

            foreach (var bubble in SelDetailBubbles)
            {
                if (bubble.AnnoSym.IsValidObject)
                    elIds.Add(bubble.AnnoSym.Id);
            }

            uid.Application.OpenAndActivateDocument(doc.PathName);
            uid.Selection.SetElementIds(elIds);
        }

        /// <summary>
        /// Shows the still-valid bubbles in Revit, or warns when every selected bubble has been
        /// deleted.
        /// </summary>
        public void ShowBubbles(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(ShowBubbles)}");
            UIDocument uid = new UIDocument(doc);
            var elIds = new List<ElementId>();
            if (SelDetailBubbles == null)
                return;

            foreach (var bubble in SelDetailBubbles)
            {
                if (bubble.AnnoSym.IsValidObject)
                    elIds.Add(bubble.AnnoSym.Id);
            }

            if (elIds.Count != 0)
                uid.ShowElements(elIds);
            else
            {
                System.Windows.MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Deletes the bubbles of every selected detail after a Yes confirmation, with all
        /// deletions in one transaction on doc. A detail whose Delete fails keeps its bubble list
        /// and only sets the warning flag, while the other details continue. After the commit, each
        /// detail left with no bubbles has its viewport removed from destinationDoc in a separate
        /// transaction, and then the list is rebuilt.
        /// </summary>
        public void RemoveBubblesWithinSelDetails(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RemoveBubblesWithinSelDetails)}");
            if (MessageBox.Show("Remove all bubbles inside (" + SelDetails.Count + ") selected 'Details' from project?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                return;

            bool somethingWentWrong = false;
            using (Transaction t = new Transaction(doc, "Remove Details"))
            {
                t.Start();
                foreach (var detail in SelDetails)
                {
                    var elIds = new List<ElementId>();
                    foreach (var bubble in detail.DetailBubbles)
                    {
                        // Elements already gone are skipped, so Delete gets only live ids.
                        if (bubble.AnnoSym.IsValidObject)
                            elIds.Add(bubble.AnnoSym.Id);
                    }

                    try
                    {
                        doc.Delete(elIds);
                        // Cleared only after a successful Delete; the later emptiness check relies
                        // on this.
                        detail.DetailBubbles.Clear();
                    }
                    catch (Exception ex)
                    {
                        somethingWentWrong = true;
                        Logger.LogWarning(ex);
                    }
                }

                // Committed before any RemoveDetail call, since RemoveDetail starts its own
                // transaction on destinationDoc.
                t.Commit();
            }

            // The guard keeps an earlier failure from being overwritten by a later success, so one
            // failure anywhere shows the warning.
            foreach (var detail in SelDetails)
            {
                if (!detail.DetailBubbles.Any())
                {
                    var errCheck = RemoveDetail(detail);
                    if (!somethingWentWrong)
                        somethingWentWrong = errCheck;
                }
            }

            if (somethingWentWrong)
                System.Windows.MessageBox.Show("Some elements cannot be removed due to dependencies or constraints.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);

            // Rebuilds Details so that the removed bubbles and details disappear from the list.
            RefreshDetails();
        }

        /// <summary>
        /// Opens a transaction on destinationDoc and finds the first viewport on the detail sheets
        /// whose view is named like the entry. It deletes that viewport and removes the entry from
        /// Details. Returns true only if the deletion threw. No match is not a failure, and the
        /// transaction is committed in every case.
        /// </summary>
        private bool RemoveDetail(ViewDraftingModel vdm)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RemoveDetail)}");
            bool somethingWentWrong = false;
            DetailSettingsViewModel dsvm = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            using (Transaction t = new Transaction(destinationDoc, "Remove Detail Bubbles"))
            {
                t.Start();
                List<ViewSheet> detailSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, dsvm);
                List<Viewport> viewportsInDetailSheets = DetailSettingTools.GetViewPortsInSheets(destinationDoc, detailSheets);
                foreach (var viewport in viewportsInDetailSheets)
                {
                    var viewId = destinationDoc.GetElement(viewport.ViewId);
                    // The match is by exact view name, so the first viewport with that name wins.
                    if (viewId.Name == vdm.ViewDraftingName)
                    {
                        try
                        {
                            destinationDoc.Delete(viewport.Id);
                            Details.Remove(vdm);
                            break;
                        }
                        catch (Exception ex)
                        {
                            somethingWentWrong = true;
                            Logger.LogWarning(ex);
                            break;
                        }
                    }
                }

                t.Commit();
            }

            return somethingWentWrong;
        }

        /// <summary>
        /// Deletes the selected bubbles from doc in one transaction after a Yes confirmation,
        /// treating SelDetail as the detail that owns them. A failed deletion is logged and the
        /// bubble stays in SelDetail. If SelDetail has no bubbles left, its viewport is removed
        /// through RemoveDetail, and the list is rebuilt at the end.
        /// </summary>
        public void RemoveSelBubbles(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RemoveSelBubbles)}");
            if (MessageBox.Show("Remove (" + SelDetailBubbles.Count + ") selected detail bubbles?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                return;

            bool somethingWentWrong = false;
            using (Transaction t = new Transaction(doc, "Remove Detail Bubbles"))
            {
                t.Start();
                foreach (var bubble in SelDetailBubbles)
                {
                    try
                    {
                        doc.Delete(bubble.AnnoSym.Id);
                        SelDetail.DetailBubbles.Remove(bubble);
                    }
                    catch (Exception ex)
                    {
                        somethingWentWrong = true;
                        Logger.LogWarning(ex);
                    }
                }

                t.Commit();
            }

            // Runs after the commit, because RemoveDetail starts its own transaction on
            // destinationDoc.
            if (!SelDetail.DetailBubbles.Any())
            {
                var errCheck = RemoveDetail(SelDetail);
                if (!somethingWentWrong)
                    somethingWentWrong = errCheck;
            }

            if (somethingWentWrong)
                System.Windows.MessageBox.Show("Some elements cannot be removed due to dependencies or constraints.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);

            RefreshDetails();
        }

        /// <summary>
        /// Reloads the viewports, collects those whose View Name matches a selected entry,
        /// activates doc and selects them. The ids come from destinationDoc, so they identify the
        /// right elements only when doc is that document.
        /// </summary>
        public void SelectDetails(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SelectDetails)}");
            UIDocument uid = new UIDocument(doc);
            var elIds = new List<ElementId>();
            if (SelDetails == null)
                return;
            RefreshViewPorts();
            foreach (Viewport detail in MasterViewports)
            {
                var viewDraftName = detail.LookupParameter("View Name");
                if (viewDraftName == null)
                    continue;

                List<ViewDraftingModel> sels = SelDetails.Where(vdm => vdm.ViewDraftingName == viewDraftName.AsValueString()).ToList();
                if (sels.Any())
                    elIds.Add(detail.Id);
            }

            uid.Application.OpenAndActivateDocument(doc.PathName);
            uid.Selection.SetElementIds(elIds);
        }

        /// <summary>
        /// Same viewport matching as SelectDetails, but it asks Revit to show the viewports;
        /// nothing happens when none match.
        /// </summary>
        public void ShowDetails(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(ShowDetails)}");
            UIDocument uid = new UIDocument(doc);
            var elIds = new List<ElementId>();
            if (SelDetails == null)
                return;
            RefreshViewPorts();
            foreach (Viewport detail in MasterViewports)
            {
                var viewDraftName = detail.LookupParameter("View Name");
                if (viewDraftName == null)
                    continue;

                List<ViewDraftingModel> sels = SelDetails.Where(vdm => vdm.ViewDraftingName == viewDraftName.AsValueString()).ToList();
                if (sels.Any())
                    elIds.Add(detail.Id);
            }

            if (elIds.Count != 0)
                uid.ShowElements(elIds);
        }

        /// <summary>
        /// Selects the still-valid bubbles of all selected details after opening doc through
        /// ProjectTools. A null entry in SelDetails makes it return before anything is selected.
        /// </summary>
        public void SelectBubblesWithinSelDetails(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SelectBubblesWithinSelDetails)}");
            UIDocument uid = new UIDocument(doc);
            var elIds = new List<ElementId>();
            if (SelDetails == null)
                return;
            foreach (var detail in SelDetails)
            {
                if (detail == null)
                    return;

                foreach (var bubble in detail.DetailBubbles)
                {
                    if (bubble.AnnoSym.IsValidObject)
                        elIds.Add(bubble.AnnoSym.Id);
                }
            }

            ProjectTools.SafelyOpenDocument(uid.Application, doc.PathName, ok2SaveIfModified: true);
            uid.Selection.SetElementIds(elIds);
        }

        #endregion

        /// <summary>
        /// Clears the name first, so a null link leaves an empty string rather than the previous
        /// path.
        /// </summary>
        private static void OnSelReferenceProjectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnSelReferenceProjectChanged)}");
            var dsvm = (DetailBrowserViewModel)d;
            dsvm.SelReferenceProjectName = "";
            if (dsvm.SelReferenceProject == null)
                return;

            dsvm.SelReferenceProjectName = dsvm.SelReferenceProject.FilePath;
        }

        /// <summary>
        /// Example: all conditions are on and the user unchecks NonAssignedBubble.
        /// isPartialSelection is set, ShowAllConditions goes false, OnShowAllConditionsChanged
        /// clears the flag and returns, and the other six stay on. Turning a flag on never turns
        /// the master back on. When the master cascades false itself, ShowAllConditions is already
        /// false here, so nothing re-enters.
        /// </summary>
        private static void OnConditionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnConditionChanged)}");
            var dsvm = (DetailBrowserViewModel)d;
            if (dsvm.ShowAllConditions == true && e.NewValue is false)
            {
                dsvm.isPartialSelection = true;
                dsvm.ShowAllConditions = false;
            }
        }

        /// <summary>
        /// With ActiveViewOnly on, it turns ShowAllViews off, unchecks every view, then checks
        /// those whose title equals the active view's name. If none match, nothing stays checked
        /// and RefreshDetails strips every bubble that has an owner view. With ActiveViewOnly off,
        /// nothing changes.
        /// </summary>
        private static void SyncViewsWithActiveView(DetailBrowserViewModel dbvm)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SyncViewsWithActiveView)}");
            var activeViewOnly = dbvm.ActiveViewOnly;
            if (activeViewOnly)
            {
                dbvm.ShowAllViews = false;
                dbvm.Views.ToList().ForEach(vm => vm.IsChecked = false);
                var activeView = dbvm.sourceDoc.ActiveView;
                var v = dbvm.Views.Where(v => v.ViewTitle == activeView.Name);
                foreach (var item in v)
                {
                    item.IsChecked = true;
                }
            }
        }

        private static void OnActiveViewOnlyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnActiveViewOnlyChanged)}");
            var dbvm = (DetailBrowserViewModel)d;
            SyncViewsWithActiveView(dbvm);
        }

        /// <summary>
        /// Runs the sync during coercion only when the new value is true, and always keeps the
        /// requested value.
        /// </summary>
        private static object CoerceOnActiveViewOnlyChanged(DependencyObject d, object baseValue)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(CoerceOnActiveViewOnlyChanged)}");
            var dbvm = (DetailBrowserViewModel)d;
            if (baseValue is true)
                SyncViewsWithActiveView(dbvm);
            return baseValue;
        }

        /// <summary>
        /// Never changes the value: it returns baseValue every time. A pending partial selection is
        /// consumed when the value is true. Otherwise, with views present and the value true, it
        /// assigns the current ShowAllViews to every view rather than baseValue; when RefreshViews
        /// calls it, the two are the same.
        /// </summary>
        private static object CoerceOnShowAllViewsChanged(DependencyObject d, object baseValue)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(CoerceOnShowAllViewsChanged)}");
            var dbvm = (DetailBrowserViewModel)d;

            if (baseValue is true && dbvm.isPartialSelection)
            {
                dbvm.isPartialSelection = false;
                return baseValue;
            }

            if (!dbvm.Views.Any())
                return baseValue;
            if (baseValue is true)
                dbvm.Views.ToList().ForEach(vm => vm.IsChecked = dbvm.ShowAllViews);

            return baseValue;
        }

        /// <summary>
        /// Example: with ActiveViewOnly off and destinationDoc at a path ending in Tower.rvt, the
        /// caption is "Project: Tower".
        /// </summary>
        private void SyncSearchCopeWithActiveView()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SyncSearchCopeWithActiveView)}");
            var activeViewOnly = ActiveViewOnly;
            if (activeViewOnly)
            {
                View activeView = null;
                activeView = sourceDoc.ActiveView;
                SearchScope = "View: " + activeView.Name;
            }
            else
            {
                SearchScope = "Project: " + Path.GetFileNameWithoutExtension(destinationDoc.PathName);
            }
        }

        /// <summary>
        /// Calls the coercion callback directly, so the sync runs on each refresh even though
        /// ActiveViewOnly does not change.
        /// </summary>
        private void SyncViewsWithActiveView()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SyncViewsWithActiveView)}");
            CoerceOnActiveViewOnlyChanged(this, ActiveViewOnly);
        }

        /// <summary>
        /// Copies the master value to all seven flags, unless a child has just turned the master
        /// off. In that case the pending flag is cleared and the children keep their values.
        /// </summary>
        private static void OnShowAllConditionsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnShowAllConditionsChanged)}");
            var dsvm = (DetailBrowserViewModel)d;
            if (dsvm.isPartialSelection)
            {
                dsvm.isPartialSelection = false;
                return;
            }

            bool conditionalValue = dsvm.ShowAllConditions;
            dsvm.AssignedDetailNotCollected = conditionalValue;
            dsvm.NonAssignedDetail = conditionalValue;
            dsvm.NonAssignedBubble = conditionalValue;
            dsvm.DetailCollectedNotOnSheet = conditionalValue;
            dsvm.BubbleDataMismatch = conditionalValue;
            dsvm.AssignedDetailNotInReferenceProject = conditionalValue;
            dsvm.NoErrorsDetected = conditionalValue;
        }

        /// <summary>
        /// Copies the new master value onto every view, unless a single view has just turned it
        /// off. An empty checklist is left alone.
        /// </summary>
        private static void OnShowAllViewsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnShowAllViewsChanged)}");
            var dsvm = (DetailBrowserViewModel)d;
            if (dsvm.isPartialSelection)
            {
                dsvm.isPartialSelection = false;
                return;
            }

            if (!dsvm.Views.Any())
                return;
            dsvm.Views.ToList().ForEach(vm => vm.IsChecked = dsvm.ShowAllViews);
        }

        /// <summary>
        /// Clears the name first, so null leaves it empty. Example: family "Title Block" with type
        /// "A1" gives "Title Block : A1".
        /// </summary>
        private static void OnSelTemplateSheetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnSelTemplateSheetChanged)}");
            var dsvm = (DetailBrowserViewModel)d;
            dsvm.SelTemplateSheetName = "";
            if (dsvm.SelTemplateSheet == null)
                return;

            dsvm.SelTemplateSheetName = dsvm.SelTemplateSheet.FamilyName + " : " + dsvm.SelTemplateSheet.Name;
        }

        /// <summary>
        /// Uses only the type Name; a null type leaves the name empty.
        /// </summary>
        private static void OnSelTemplateViewTitleChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnSelTemplateViewTitleChanged)}");
            var dsvm = (DetailBrowserViewModel)d;
            dsvm.SelTemplateViewTitleName = "";
            if (dsvm.SelTemplateViewTitle == null)
                return;

            dsvm.SelTemplateViewTitleName = dsvm.SelTemplateViewTitle.Name;
        }
    }
}
