/*
 * Backs a WPF detail browser over Revit. It reads annotation bubbles from the source document, and
 * drafting-view details, detail sheets and viewports from the destination document, then publishes
 * the filtered result as Details and the views that own the bubbles as Views. RefreshDetailBrowser
 * reloads the settings-driven selections and then rebuilds Details and Views; RefreshDetails runs
 * a fixed pipeline that gathers, narrows by checked views and search text, marks errors and keeps
 * only the checked condition categories. The ShowAllViews and ShowAllConditions master switches
 * and their per-item flags push changes to each other through property callbacks, and the
 * isPartialSelection field suppresses one cascade when a single item is turned off. Commands only
 * store a request on the handler and raise the external event; the public methods that take a
 * Document start transactions or change Revit's selection, which Revit permits only from an API
 * context such as an external event handler.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace GarbeRen.Revit.ViewModels
{
    /// <summary>
    /// Bound state lives in dependency properties so that change and coerce callbacks can be
    /// attached; those static callbacks cast the sender back to this type to reach the private
    /// fields below.
    /// </summary>
    public class DetailBrowserViewModel : DependencyObject
    {
        /// <summary>
        /// Settings reference resolved from the source document in the constructor; the settings
        /// lookups pass it together with sourceDoc, so it must be set before any of them run.
        /// </summary>
        private string lspecFile;
        /// <summary>
        /// Document the bubbles are collected from, whose active view drives active-view-only mode,
        /// and which hosts the reference project link.
        /// </summary>
        private Document sourceDoc;
        /// <summary>
        /// Document holding the drafting views, detail sheets and viewports that details are
        /// checked against; set by the constructor and replaced whenever SelDestinationProject
        /// changes. When it is null, GetDetailsNotOnSheet returns an empty list.
        /// </summary>
        private Document destinationDoc;
        /// <summary>
        /// One-shot flag, set just before a master switch (ShowAllViews or ShowAllConditions) is
        /// turned off because one item was unchecked. That switch's callbacks see it, skip pushing
        /// the new value to every item and clear it, so the other items keep their state.
        /// </summary>
        private bool isPartialSelection;

        /// <summary>
        /// Commands write the request kind into this handler before raising m_ExEvent; each command
        /// overwrites the request left by the previous one.
        /// </summary>
        public DetailBrowserHandler m_Handler;
        public ExternalEvent m_ExEvent;

        /// <summary>
        /// Result list shown in the browser. RefreshDetails assigns a new collection each time,
        /// while RemoveDetail removes single entries from the current one.
        /// </summary>
        public static DependencyProperty DetailsProperty = DependencyProperty.Register("Details", typeof(ObservableCollection<ViewDraftingModel>), typeof(DetailBrowserViewModel));

        public static readonly DependencyProperty SearchScopeProperty = DependencyProperty.Register("SearchScope", typeof(string), typeof(DetailBrowserViewModel));

        public static DependencyProperty SelDetailProperty = DependencyProperty.Register("SelDetail", typeof(ViewDraftingModel), typeof(DetailBrowserViewModel));

        public static DependencyProperty SelDetailsProperty = DependencyProperty.Register("SelDetails", typeof(ObservableCollection<ViewDraftingModel>), typeof(DetailBrowserViewModel));

        public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(DetailBrowserViewModel));

        /// <summary>
        /// This and the six flags below are the seven condition flags that decide which error
        /// categories FilterDetailsByConditions keeps. All of them share OnConditionChanged, which
        /// turns ShowAllConditions off without touching the other flags.
        /// </summary>
        public static readonly DependencyProperty AssignedDetailNotCollectedProperty = DependencyProperty.Register("AssignedDetailNotCollected", typeof(bool), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnConditionChanged));

        public static readonly DependencyProperty NonAssignedBubbleProperty = DependencyProperty.Register("NonAssignedBubble", typeof(bool), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnConditionChanged));

        public static readonly DependencyProperty NonAssignedDetailProperty = DependencyProperty.Register("NonAssignedDetail", typeof(bool), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnConditionChanged));

        public static readonly DependencyProperty DetailCollectedNotOnSheetProperty = DependencyProperty.Register("DetailCollectedNotOnSheet", typeof(bool), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnConditionChanged));

        public static readonly DependencyProperty BubbleDataMismatchProperty = DependencyProperty.Register("BubbleDataMismatch", typeof(bool), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnConditionChanged));

        public static readonly DependencyProperty AssignedDetailNotInReferenceProjectProperty = DependencyProperty.Register("AssignedDetailNotInReferenceProject", typeof(bool), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnConditionChanged));

        public static readonly DependencyProperty NoErrorsDetectedProperty = DependencyProperty.Register("NoErrorsDetected", typeof(bool), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnConditionChanged));

        /// <summary>
        /// Master switch for the condition flags: a change copies its value to all seven through
        /// OnShowAllConditionsChanged, unless a partial selection is pending.
        /// </summary>
        public static readonly DependencyProperty ShowAllConditionsProperty = DependencyProperty.Register("ShowAllConditions", typeof(bool), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnShowAllConditionsChanged));

        /// <summary>
        /// Master switch for the Views check boxes. The coerce callback runs on each SetValue
        /// before the change callback; both may write IsChecked on the view entries.
        /// </summary>
        public static readonly DependencyProperty ShowAllViewsProperty = DependencyProperty.Register("ShowAllViews", typeof(bool), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnShowAllViewsChanged, CoerceOnShowAllViewsChanged));

        public static DependencyProperty ViewsProperty = DependencyProperty.Register("Views", typeof(ObservableCollection<ViewModel>), typeof(DetailBrowserViewModel));

        public static readonly DependencyProperty SearchDetailProperty = DependencyProperty.Register("SearchDetail", typeof(string), typeof(DetailBrowserViewModel));

        public static readonly DependencyProperty SelReferenceProjectProperty = DependencyProperty.Register("SelReferenceProject", typeof(RevitLinkModel), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnSelReferenceProjectChanged));

        /// <summary>
        /// Display text for the reference link, kept in step by OnSelReferenceProjectChanged; the
        /// sheet and view title names below are kept in step the same way.
        /// </summary>
        public static readonly DependencyProperty SelReferenceProjectNameProperty = DependencyProperty.Register("SelReferenceProjectName", typeof(string), typeof(DetailBrowserViewModel));

        public static readonly DependencyProperty SelTemplateSheetProperty = DependencyProperty.Register("SelTemplateSheet", typeof(FamilySymbol), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnSelTemplateSheetChanged));

        public static readonly DependencyProperty SelTemplateSheetNameProperty = DependencyProperty.Register("SelTemplateSheetName", typeof(string), typeof(DetailBrowserViewModel));

        public static readonly DependencyProperty SelTemplateViewTitleProperty = DependencyProperty.Register("SelTemplateViewTitle", typeof(ElementType), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnSelTemplateViewTitleChanged));

        public static readonly DependencyProperty SelTemplateViewTitleNameProperty = DependencyProperty.Register("SelTemplateViewTitleName", typeof(string), typeof(DetailBrowserViewModel));

        /// <summary>
        /// Changing this opens and activates the destination project and swaps destinationDoc, so
        /// it has to be set before anything reads destinationDoc.
        /// </summary>
        public static readonly DependencyProperty SelDestinationProjectProperty = DependencyProperty.Register("SelDestinationProject", typeof(RevitProjectFile), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnSelDestinationProjectChanged));

        /// <summary>
        /// Both callbacks run SyncViewsWithActiveView; the coerce callback does so only when the
        /// incoming value is true.
        /// </summary>
        public static readonly DependencyProperty ActiveViewOnlyProperty = DependencyProperty.Register("ActiveViewOnly", typeof(bool), typeof(DetailBrowserViewModel), new FrameworkPropertyMetadata(OnActiveViewOnlyChanged, CoerceOnActiveViewOnlyChanged));

        /// <summary>
        /// Single selected bubble. The bubble commands enable on either this or SelDetailBubbles,
        /// while the bubble methods act on the list.
        /// </summary>
        public static readonly DependencyProperty SelDetailBubbleProperty = DependencyProperty.Register("SelDetailBubble", typeof(DetailBubbleModel), typeof(DetailBrowserViewModel));

        public static readonly DependencyProperty SelDetailBubblesProperty = DependencyProperty.Register("SelDetailBubbles", typeof(ObservableCollection<DetailBubbleModel>), typeof(DetailBrowserViewModel));

        /// <summary>
        /// Replaced on each RefreshDetails with the bubbles read from sourceDoc; the same list
        /// feeds detail gathering and GetErrorDetails.
        /// </summary>
        public static readonly DependencyProperty MasterBubblesProperty = DependencyProperty.Register("MasterBubbles", typeof(ObservableCollection<AnnotationSymbol>), typeof(DetailBrowserViewModel));

        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(DetailBrowserViewModel));

        /// <summary>
        /// Filled only by RefreshViewPorts from the destination's detail sheets; SelectDetails and
        /// ShowDetails read it straight after refreshing it.
        /// </summary>
        public static readonly DependencyProperty MasterViewportsProperty = DependencyProperty.Register("MasterViewports", typeof(ObservableCollection<Viewport>), typeof(DetailBrowserViewModel));

        public ObservableCollection<ViewDraftingModel> Details
        {
            get
            {
                return (ObservableCollection<ViewDraftingModel>)GetValue(DetailsProperty);
            }
            set
            {
                SetValue(DetailsProperty, value);
            }
        }

        /// <summary>
        /// Display label written by SyncSearchCopeWithActiveView; nothing in this class reads it
        /// back.
        /// </summary>
        public string SearchScope
        {
            get
            {
                return Conversions.ToString(GetValue(SearchScopeProperty));
            }
            set
            {
                SetValue(SearchScopeProperty, value);
            }
        }

        /// <summary>
        /// Single selected detail. RemoveSelBubbles removes bubbles from this model and may remove
        /// its viewport, so it must be the detail the selected bubbles belong to.
        /// </summary>
        public ViewDraftingModel SelDetail
        {
            get
            {
                return (ViewDraftingModel)GetValue(SelDetailProperty);
            }
            set
            {
                SetValue(SelDetailProperty, value);
            }
        }

        /// <summary>
        /// Multi-selection of details; the constructor creates it because several can-execute
        /// checks call Any on it without a null check.
        /// </summary>
        public ObservableCollection<ViewDraftingModel> SelDetails
        {
            get
            {
                return (ObservableCollection<ViewDraftingModel>)GetValue(SelDetailsProperty);
            }
            set
            {
                SetValue(SelDetailsProperty, value);
            }
        }

        /// <summary>
        /// Set to true by the two edit commands before their request is sent.
        /// </summary>
        public bool WaitingForRevit
        {
            get
            {
                return Conversions.ToBoolean(GetValue(WaitingForRevitProperty));
            }
            set
            {
                SetValue(WaitingForRevitProperty, value);
            }
        }

        public bool AssignedDetailNotCollected
        {
            get
            {
                return Conversions.ToBoolean(GetValue(AssignedDetailNotCollectedProperty));
            }
            set
            {
                SetValue(AssignedDetailNotCollectedProperty, value);
            }
        }

        public bool NonAssignedBubble
        {
            get
            {
                return Conversions.ToBoolean(GetValue(NonAssignedBubbleProperty));
            }
            set
            {
                SetValue(NonAssignedBubbleProperty, value);
            }
        }

        public bool NonAssignedDetail
        {
            get
            {
                return Conversions.ToBoolean(GetValue(NonAssignedDetailProperty));
            }
            set
            {
                SetValue(NonAssignedDetailProperty, value);
            }
        }

        public bool DetailCollectedNotOnSheet
        {
            get
            {
                return Conversions.ToBoolean(GetValue(DetailCollectedNotOnSheetProperty));
            }
            set
            {
                SetValue(DetailCollectedNotOnSheetProperty, value);
            }
        }

        public bool BubbleDataMismatch
        {
            get
            {
                return Conversions.ToBoolean(GetValue(BubbleDataMismatchProperty));
            }
            set
            {
                SetValue(BubbleDataMismatchProperty, value);
            }
        }

        public bool AssignedDetailNotInReferenceProject
        {
            get
            {
                return Conversions.ToBoolean(GetValue(AssignedDetailNotInReferenceProjectProperty));
            }
            set
            {
                SetValue(AssignedDetailNotInReferenceProjectProperty, value);
            }
        }

        public bool NoErrorsDetected
        {
            get
            {
                return Conversions.ToBoolean(GetValue(NoErrorsDetectedProperty));
            }
            set
            {
                SetValue(NoErrorsDetectedProperty, value);
            }
        }

        public bool ShowAllConditions
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ShowAllConditionsProperty));
            }
            set
            {
                SetValue(ShowAllConditionsProperty, value);
            }
        }

        public bool ShowAllViews
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ShowAllViewsProperty));
            }
            set
            {
                SetValue(ShowAllViewsProperty, value);
            }
        }

        public ObservableCollection<ViewModel> Views
        {
            get
            {
                return (ObservableCollection<ViewModel>)GetValue(ViewsProperty);
            }
            set
            {
                SetValue(ViewsProperty, value);
            }
        }

        /// <summary>
        /// Case-insensitive substring filter on detail names in RefreshDetails; null and empty both
        /// mean no filter.
        /// </summary>
        public string SearchDetail
        {
            get
            {
                return Conversions.ToString(GetValue(SearchDetailProperty));
            }
            set
            {
                SetValue(SearchDetailProperty, value);
            }
        }

        public RevitLinkModel SelReferenceProject
        {
            get
            {
                return (RevitLinkModel)GetValue(SelReferenceProjectProperty);
            }
            set
            {
                SetValue(SelReferenceProjectProperty, value);
            }
        }

        public string SelReferenceProjectName
        {
            get
            {
                return Conversions.ToString(GetValue(SelReferenceProjectNameProperty));
            }
            set
            {
                SetValue(SelReferenceProjectNameProperty, value);
            }
        }

        public FamilySymbol SelTemplateSheet
        {
            get
            {
                return (FamilySymbol)GetValue(SelTemplateSheetProperty);
            }
            set
            {
                SetValue(SelTemplateSheetProperty, value);
            }
        }

        public string SelTemplateSheetName
        {
            get
            {
                return Conversions.ToString(GetValue(SelTemplateSheetNameProperty));
            }
            set
            {
                SetValue(SelTemplateSheetNameProperty, value);
            }
        }

        public ElementType SelTemplateViewTitle
        {
            get
            {
                return (ElementType)GetValue(SelTemplateViewTitleProperty);
            }
            set
            {
                SetValue(SelTemplateViewTitleProperty, value);
            }
        }

        public string SelTemplateViewTitleName
        {
            get
            {
                return Conversions.ToString(GetValue(SelTemplateViewTitleNameProperty));
            }
            set
            {
                SetValue(SelTemplateViewTitleNameProperty, value);
            }
        }

        public RevitProjectFile SelDestinationProject
        {
            get
            {
                return (RevitProjectFile)GetValue(SelDestinationProjectProperty);
            }
            set
            {
                SetValue(SelDestinationProjectProperty, value);
            }
        }

        public bool ActiveViewOnly
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ActiveViewOnlyProperty));
            }
            set
            {
                SetValue(ActiveViewOnlyProperty, value);
            }
        }

        public DetailBubbleModel SelDetailBubble
        {
            get
            {
                return (DetailBubbleModel)GetValue(SelDetailBubbleProperty);
            }
            set
            {
                SetValue(SelDetailBubbleProperty, value);
            }
        }

        public ObservableCollection<DetailBubbleModel> SelDetailBubbles
        {
            get
            {
                return (ObservableCollection<DetailBubbleModel>)GetValue(SelDetailBubblesProperty);
            }
            set
            {
                SetValue(SelDetailBubblesProperty, value);
            }
        }

        public ObservableCollection<AnnotationSymbol> MasterBubbles
        {
            get
            {
                return (ObservableCollection<AnnotationSymbol>)GetValue(MasterBubblesProperty);
            }
            set
            {
                SetValue(MasterBubblesProperty, value);
            }
        }

        /// <summary>
        /// Holds the first failed settings check from IsSettingGood, or an empty string when all
        /// pass; the search and apply commands show it.
        /// </summary>
        public string ErrorMessage
        {
            get
            {
                return Conversions.ToString(GetValue(ErrorMessageProperty));
            }
            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }

        public ObservableCollection<Viewport> MasterViewports
        {
            get
            {
                return (ObservableCollection<Viewport>)GetValue(MasterViewportsProperty);
            }
            set
            {
                SetValue(MasterViewportsProperty, value);
            }
        }

        /// <summary>
        /// Each get returns a new RelayCommand wrapping the matching execute and can-execute
        /// methods; every command below follows the same pattern.
        /// </summary>
        public ICommand RemoveBubbleWithinSelDetailCommand
        {
            get
            {
                return new RelayCommand(RemoveBubbleWithinSelDetailCommand_Execute, RemoveBubbleWithinSelDetailCommand_CanExecute);
            }
        }

        /// <summary>
        /// Enabled when at least one detail is in SelDetails or a single SelDetail is set.
        /// </summary>
        private bool RemoveBubbleWithinSelDetailCommand_CanExecute(object obj)
        {
            if (!SelDetails.Any<ViewDraftingModel>() && SelDetail is null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Nothing changes here: the request kind is stored on the handler and the external event
        /// is raised, and Revit runs the handler once it processes that event.
        /// </summary>
        private void RemoveBubbleWithinSelDetailCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RemoveBubbleWithinSelDetailCommand_Execute)}");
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
        /// Enabled only for a single detail that has bubbles. More than one entry in SelDetails, no
        /// SelDetail, or a SelDetail without bubbles disables it; e.g. Count 1 with a SelDetail of
        /// 3 bubbles enables it, while Count 2 disables it whatever the bubbles.
        /// </summary>
        private bool EditBubbleWithinSelDetail_CanExecute(object obj)
        {
            if (SelDetails.Count > 1 || SelDetail is null)
            {
                return false;
            }
            if (!SelDetail.DetailBubbles.Any<DetailBubbleModel>())
            {
                return false;
            }
            return true;
        }

        private void EditBubbleWithinSelDetailCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(EditBubbleWithinSelDetailCommand_Execute)}");
            // WaitingForRevit is set before SelDetails is checked, so it is set even when the
            // method returns without raising the event.
            WaitingForRevit = true;
            if (SelDetails == null)
            {
                return;
            }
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
        /// Enabled when the bubble list has entries or a single bubble is selected; the show, edit
        /// and remove bubble commands below use the same rule.
        /// </summary>
        private bool SelectBubblesCommand_CanExecute(object obj)
        {
            if (!SelDetailBubbles.Any<DetailBubbleModel>() && SelDetailBubble is null)
            {
                return false;
            }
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
            if (!SelDetailBubbles.Any<DetailBubbleModel>() && SelDetailBubble is null)
            {
                return false;
            }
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
            if (!SelDetailBubbles.Any<DetailBubbleModel>() && SelDetailBubble is null)
            {
                return false;
            }
            return true;
        }

        private void EditBubblesCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(EditBubblesCommand_Execute)}");
            // Same ordering as the detail edit command: the flag goes up before SelDetailBubbles
            // is checked.
            WaitingForRevit = true;
            if (SelDetailBubbles == null)
            {
                return;
            }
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
            if (!SelDetailBubbles.Any<DetailBubbleModel>() && SelDetailBubble is null)
            {
                return false;
            }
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
                return new RelayCommand(obj => SearchCommand_Execute(), SearchCommand_CanExecute);
            }
        }

        private bool SearchCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Validates the stored settings first. On failure it shows ErrorMessage with an error icon
        /// and leaves Details as they are; otherwise it rebuilds Details without reloading the
        /// selections or Views.
        /// </summary>
        private void SearchCommand_Execute()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SearchCommand_Execute)}");
            if (!IsSettingGood())
            {
                MessageBox.Show(ErrorMessage, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }
            RefreshDetails();
        }

        public ICommand ApplyCommand
        {
            get
            {
                return new RelayCommand(obj => ApplyCommand_Execute(), ApplyCommand_CanExecute);
            }
        }

        private bool ApplyCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Runs the same steps as SearchCommand_Execute.
        /// </summary>
        private void ApplyCommand_Execute()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(ApplyCommand_Execute)}");
            if (!IsSettingGood())
            {
                MessageBox.Show(ErrorMessage, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Hand);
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
        /// Runs after a view's check box is clicked. When ShowAllViews is on and the loop meets a
        /// view that is now unchecked, it turns ShowAllViews off with a partial selection flagged,
        /// so the change callback leaves the other views checked.
        /// </summary>
        private void ViewClickCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(ViewClickCommand_Execute)}");
            if (!ShowAllViews)
            {
                return;
            }
            foreach (ViewModel viewModel in Views)
            {
                bool? isChecked = viewModel.IsChecked;
                // Negates the nullable state: false becomes true and true becomes false, while
                // null stays null and reads as false below, so an indeterminate view never
                // switches the master off.
                bool? flag = (isChecked != null) ? new bool?(!isChecked.GetValueOrDefault()) : null;
                isChecked = flag;
                if (isChecked.GetValueOrDefault())
                {
                    // Set before ShowAllViews changes because its coerce and change callbacks read
                    // the flag during that SetValue; the change callback clears it again.
                    isPartialSelection = true;
                    ShowAllViews = false;
                    return;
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
        /// Same enabling rule as the remove-bubbles-within-detail command: any entry in SelDetails
        /// or a SelDetail.
        /// </summary>
        private bool SelectDetailsCommand_CanExecute(object obj)
        {
            if (!SelDetails.Any<ViewDraftingModel>() && SelDetail is null)
            {
                return false;
            }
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
            if (!SelDetails.Any<ViewDraftingModel>() && SelDetail is null)
            {
                return false;
            }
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
        /// Unlike search and apply, this reloads the stored selections and Views as well, and it
        /// does not validate the settings first.
        /// </summary>
        private void RefreshCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RefreshCommand_Execute)}");
            RefreshDetailBrowser();
        }

        /// <summary>
        /// Checks, in order, the reference project, the template sheet and the template view title,
        /// stopping at the first failure and leaving its text in ErrorMessage. retVal here means a
        /// problem was found, so the method returns its negation: true only when all three checks
        /// pass.
        /// </summary>
        private bool IsSettingGood()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(IsSettingGood)}");

            bool retVal = false;
            // Settings are read fresh on each call rather than taken from the SelTemplateSheet and
            // SelTemplateViewTitle properties of this view model.
            DetailSettingsViewModel detailSettingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            ErrorMessage = "";
            if (!DetailSettingTools.IsSelReferenceProjectGood(sourceDoc, lspecFile, null))
            {
                ErrorMessage = "Please check detail reference project.";
                retVal = true;
            }
            else if (detailSettingsViewModel.SelTemplateSheet is null)
            {
                ErrorMessage = "Please check detail template sheet.";
                retVal = true;
            }
            else if (detailSettingsViewModel.SelTemplateViewTitle is null)
            {
                ErrorMessage = "Please check detail template view title.";
                retVal = true;
            }
            return !retVal;
        }

        private static void OnSelDestinationProjectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnSelDestinationProjectChanged)}");

            // WPF calls this only when the value actually changes, so assigning the same project
            // again does not reopen it. The UIDocument is built only to reach the UIApplication
            // needed to open the destination, and the returned document replaces destinationDoc.
            DetailBrowserViewModel dbvm = (DetailBrowserViewModel)d;
            UIDocument uidoc = new UIDocument(dbvm.sourceDoc);
            DetailSettingsViewModel detailSettingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(dbvm.sourceDoc, dbvm.lspecFile);
            Document destinationDoc = DetailSettingTools.OpenAndActivateDestinationProject(uidoc.Application, dbvm.lspecFile, detailSettingsViewModel);
            dbvm.destinationDoc = destinationDoc;
        }

        /// <summary>
        /// Fires when any of the seven condition flags changes. Only a flag turning false while
        /// ShowAllConditions is still on acts: the partial-selection flag is set first, so
        /// OnShowAllConditionsChanged skips resetting the other six. When ShowAllConditions itself
        /// clears the flags, it is already false at that point, so this does nothing and no loop
        /// arises.
        /// </summary>
        private static void OnConditionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnConditionChanged)}");
            DetailBrowserViewModel dbvm = (DetailBrowserViewModel)d;
            if (dbvm.ShowAllConditions && Operators.ConditionalCompareObjectEqual(e.NewValue, false, false))
            {
                dbvm.isPartialSelection = true;
                dbvm.ShowAllConditions = false;
            }
        }

        /// <summary>
        /// Does nothing unless ActiveViewOnly is on. Then it turns ShowAllViews off, unchecks every
        /// view and checks only the entries whose title equals the active view's name; if none
        /// matches, all views end up unchecked.
        /// </summary>
        private static void SyncViewsWithActiveView(DetailBrowserViewModel dbvm)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SyncViewsWithActiveView)}");

            bool activeViewOnly = dbvm.ActiveViewOnly;
            if (activeViewOnly)
            {
                // Turning ShowAllViews off also runs its change callback, which unchecks all views
                // unless a partial selection is pending; the explicit unchecking below covers that
                // case too.
                dbvm.ShowAllViews = false;
                // Copied to a List only to use its ForEach; the entries are the same objects held
                // by Views.
                dbvm.Views.ToList<ViewModel>().ForEach(delegate (ViewModel vm)
                {
                    vm.IsChecked = new bool?(false);
                });
                View activeView = null;
                activeView = dbvm.sourceDoc.ActiveView;
                // CompareString with text comparison off compares ordinally, so a view titled
                // "Plan A" does not match an active view named "plan a".
                IEnumerable<ViewModel> source = from v in dbvm.Views
                                                where Operators.CompareString(v.ViewTitle, activeView.Name, false) == 0
                                                select v;
                foreach (ViewModel viewModel in source)
                {
                    viewModel.IsChecked = new bool?(true);
                }
            }
        }

        private static void OnActiveViewOnlyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnActiveViewOnlyChanged)}");
            DetailBrowserViewModel dbvm = (DetailBrowserViewModel)d;
            SyncViewsWithActiveView(dbvm);
        }

        /// <summary>
        /// Runs on each set, before the change callback, and returns the value unchanged. When the
        /// incoming value is true it syncs the views; a change to true then syncs again in
        /// OnActiveViewOnlyChanged, which yields the same checked set.
        /// </summary>
        private static object CoerceOnActiveViewOnlyChanged(DependencyObject d, object baseValue)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(CoerceOnActiveViewOnlyChanged)}");
            DetailBrowserViewModel dbvm = (DetailBrowserViewModel)d;
            if (Operators.ConditionalCompareObjectEqual(baseValue, true, false))
            {
                SyncViewsWithActiveView(dbvm);
            }
            return baseValue;
        }

        /// <summary>
        /// Returns the incoming value unchanged in every branch and is used only for its side
        /// effects. An incoming true with a partial selection pending just clears the flag. With
        /// views present and an incoming true, every entry is set to the ShowAllViews value read at
        /// that moment; RefreshViews calls this directly with the stored value, and that is where
        /// it checks every rebuilt entry.
        /// </summary>
        private static object CoerceOnShowAllViewsChanged(DependencyObject d, object baseValue)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(CoerceOnShowAllViewsChanged)}");
            DetailBrowserViewModel dbvm = (DetailBrowserViewModel)d;
            if (Operators.ConditionalCompareObjectEqual(baseValue, true, false) && dbvm.isPartialSelection)
            {
                dbvm.isPartialSelection = false;
                return baseValue;
            }
            if (!dbvm.Views.Any<ViewModel>())
            {
                return baseValue;
            }
            if (Operators.ConditionalCompareObjectEqual(baseValue, true, false))
            {
                dbvm.Views.ToList<ViewModel>().ForEach(delegate (ViewModel vm)
                {
                    vm.IsChecked = new bool?(dbvm.ShowAllViews);
                });
            }
            return baseValue;
        }

        /// <summary>
        /// Sets the scope label to "View: " plus the active view's name in active-view-only mode,
        /// otherwise "Project: " plus the destination file name without folder or extension; e.g. a
        /// destination saved as Tower.rvt gives "Project: Tower".
        /// </summary>
        private void SyncSearchCopeWithActiveView()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SyncSearchCopeWithActiveView)}");
            bool activeViewOnly = ActiveViewOnly;
            if (activeViewOnly)
            {
                View activeView = null;
                activeView = sourceDoc.ActiveView;
                SearchScope = "View: " + activeView.Name;
                return;
            }
            SearchScope = "Project: " + Path.GetFileNameWithoutExtension(destinationDoc.PathName);
        }

        /// <summary>
        /// Re-runs the active-view sync through the coerce callback with the current ActiveViewOnly
        /// value, so RefreshDetails can apply it without setting the property; the boxed bool
        /// matches that callback's comparison with true.
        /// </summary>
        private void SyncViewsWithActiveView()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SyncViewsWithActiveView)}");
            CoerceOnActiveViewOnlyChanged(this, ActiveViewOnly);
        }

        /// <summary>
        /// A pending partial selection means one flag was just unchecked; the flag is consumed and
        /// the other six keep their values. Otherwise the master value is copied to all seven
        /// flags, e.g. turning it on checks every category so FilterDetailsByConditions includes
        /// them all.
        /// </summary>
        private static void OnShowAllConditionsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnShowAllConditionsChanged)}");
            DetailBrowserViewModel dbvm = (DetailBrowserViewModel)d;
            if (dbvm.isPartialSelection)
            {
                dbvm.isPartialSelection = false;
                return;
            }
            bool showAllConditions = dbvm.ShowAllConditions;
            dbvm.AssignedDetailNotCollected = showAllConditions;
            dbvm.NonAssignedDetail = showAllConditions;
            dbvm.NonAssignedBubble = showAllConditions;
            dbvm.DetailCollectedNotOnSheet = showAllConditions;
            dbvm.BubbleDataMismatch = showAllConditions;
            dbvm.AssignedDetailNotInReferenceProject = showAllConditions;
            dbvm.NoErrorsDetected = showAllConditions;
        }

        /// <summary>
        /// Same pattern as the conditions switch: a pending partial selection is consumed without
        /// touching the entries; otherwise, if any views exist, each entry's IsChecked gets the new
        /// master value.
        /// </summary>
        private static void OnShowAllViewsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnShowAllViewsChanged)}");
            DetailBrowserViewModel dbvm = (DetailBrowserViewModel)d;
            if (dbvm.isPartialSelection)
            {
                dbvm.isPartialSelection = false;
                return;
            }
            if (!dbvm.Views.Any<ViewModel>())
            {
                return;
            }
            dbvm.Views.ToList<ViewModel>().ForEach(delegate (ViewModel vm)
            {
                vm.IsChecked = new bool?(dbvm.ShowAllViews);
            });
        }

        private static void OnSelReferenceProjectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnSelReferenceProjectChanged)}");
            DetailBrowserViewModel detailBrowserViewModel = (DetailBrowserViewModel)d;
            // The name is cleared first so a null link leaves it empty instead of showing the
            // previous path; the two handlers below do the same.
            detailBrowserViewModel.SelReferenceProjectName = "";
            if (detailBrowserViewModel.SelReferenceProject is null)
            {
                return;
            }
            detailBrowserViewModel.SelReferenceProjectName = detailBrowserViewModel.SelReferenceProject.FilePath;
        }

        private static void OnSelTemplateViewTitleChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnSelTemplateViewTitleChanged)}");
            DetailBrowserViewModel detailBrowserViewModel = (DetailBrowserViewModel)d;
            detailBrowserViewModel.SelTemplateViewTitleName = "";
            if (detailBrowserViewModel.SelTemplateViewTitle is null)
            {
                return;
            }
            detailBrowserViewModel.SelTemplateViewTitleName = detailBrowserViewModel.SelTemplateViewTitle.Name;
        }

        private static void OnSelTemplateSheetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(OnSelTemplateSheetChanged)}");
            DetailBrowserViewModel detailBrowserViewModel = (DetailBrowserViewModel)d;
            detailBrowserViewModel.SelTemplateSheetName = "";
            if (detailBrowserViewModel.SelTemplateSheet is null)
            {
                return;
            }
            // Display form is family name, colon, type name, e.g. family "Title Block" with type
            // "A1" gives "Title Block : A1".
            detailBrowserViewModel.SelTemplateSheetName = detailBrowserViewModel.SelTemplateSheet.FamilyName + " : " + detailBrowserViewModel.SelTemplateSheet.Name;
        }

        /// <summary>
        /// Reloads the four stored selections from the settings, then rebuilds Details and finally
        /// Views. The order matters: setting SelDestinationProject can swap destinationDoc, which
        /// RefreshDetails reads, and RefreshViews derives the view list from the Details that
        /// RefreshDetails has just published.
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

        private void RefreshViewPorts()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RefreshViewPorts)}");

            // Replaces MasterViewports with the viewports on the destination's detail sheets; null
            // is passed where GetErrorDetails passes the bubble list.
            DetailSettingsViewModel detailSettingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            List<ViewSheet> existingDetailSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, detailSettingsViewModel);
            List<Viewport> viewPortsInSheets = DetailSettingTools.GetViewPortsInSheets(destinationDoc, existingDetailSheets, null);
            MasterViewports = new ObservableCollection<Viewport>(viewPortsInSheets);

        }

        /// <summary>
        /// Builds Details in a fixed order: gather, narrow by checked views, narrow by search text,
        /// mark errors, keep the checked condition categories, then publish. Marking has to come
        /// before the condition filter because the no-errors category and the mismatch category
        /// read HasErrors and the names the marking pass settles.
        /// </summary>
        public void RefreshDetails()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RefreshDetails)}");

            // MasterBubbles is replaced first, so the detail gathering and GetErrorDetails below
            // work from the same bubble set the view shows.
            MasterBubbles = new ObservableCollection<AnnotationSymbol>(DetailSettingTools.GetDetailBubbles(sourceDoc, true));

            List<AnnotationSymbol> bubbles = MasterBubbles.ToList<AnnotationSymbol>();
            Document animatedDoc = sourceDoc;
            // Details are read from destinationDoc and paired with the source document's bubbles;
            // the result is copied into a new list because later steps add and remove entries.
            List<ViewDraftingModel> detailsInProject = new List<ViewDraftingModel>(DetailSettingTools.GetDetailsWithAssociatedAssignedBubbles(destinationDoc, bubbles, animatedDoc));

            // Details built from the viewports tied to these bubbles are appended, so they go
            // through the same view, search and condition filters as the rest.
            List<ViewDraftingModel> errorDetails = GetErrorDetails(bubbles);
            if (errorDetails.Any<ViewDraftingModel>())
            {
                detailsInProject.AddRange(errorDetails);
            }

            // The scope label and the active-view check states are refreshed before the view
            // filter below reads IsChecked.
            SyncSearchCopeWithActiveView();
            SyncViewsWithActiveView();

            // With no views listed yet, as on the first refresh from the constructor, no view
            // filtering happens.
            if (Views != null && Views.Any<ViewModel>())
            {
                // Titles of the checked views; if views exist but none is checked, this is empty
                // and every bubble that has an owner view is dropped.
                var viewGroups = from v in Views
                                 where v.IsChecked == true
                                 select v.ViewTitle;
                List<ViewDraftingModel> toBeRemoved = new List<ViewDraftingModel>();
                foreach (ViewDraftingModel vdm in detailsInProject)
                {
                    // A bubble whose owner view is not checked is dropped from its detail. A
                    // bubble with no owner view is kept, because RefreshViews skips null owners.
                    List<DetailBubbleModel> bubblesToBeRemoved = EnumerableExtensions.ToList<DetailBubbleModel>(vdm.DetailBubbles.Where((DetailBubbleModel dbm) => dbm.AnnoSymOwnerView != null && !viewGroups.Contains(dbm.AnnoSymOwnerView.ViewTitle)));
                    foreach (DetailBubbleModel dbm in bubblesToBeRemoved)
                    {
                        vdm.DetailBubbles.Remove(dbm);
                        // A detail is queued for removal only when this filtering empties it; a
                        // detail that had no bubbles to begin with stays in the list.
                        if (!vdm.DetailBubbles.Any<DetailBubbleModel>())
                        {
                            toBeRemoved.Add(vdm);
                        }
                    }
                }
                // Details are removed after the loop so detailsInProject is not changed while it
                // is being enumerated.
                detailsInProject.RemoveAll((ViewDraftingModel vdm) => toBeRemoved.Contains(vdm));
            }

            if (SearchDetail != null && SearchDetail != "")
            {
                // Copied to a local so the lambda below reads a plain string instead of the
                // dependency property for each entry.
                string SearchDetailTemp = SearchDetail;
                // Case-insensitive substring match, e.g. search "wall" keeps "Typical WALL
                // Section" and drops "Roof Edge".
                detailsInProject.RemoveAll((ViewDraftingModel vdm) => !vdm.ViewDraftingName.ToLower().Contains(SearchDetailTemp.ToLower()));
            }

            MarkErrors(detailsInProject);
            FilterDetailsByConditions(detailsInProject);

            // A new collection is assigned instead of editing the old one, so bindings see a
            // single replacement.
            Details = new System.Collections.ObjectModel.ObservableCollection<ViewDraftingModel>(detailsInProject);

        }

        /// <summary>
        /// The invalid-name pass goes first because it replaces the "Invalid View Drafting" entry
        /// with per-detail entries that the later passes then check by name.
        /// </summary>
        private void MarkErrors(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(MarkErrors)}");
            MarkErrorsBecauseOfInvalidViewName(detailsInProject);
            MarkErrorsBecauseOfDetailsNotOnSheet(detailsInProject);
            MarkErrorsBecauseOfDetailsNotExistInReferenceProject(detailsInProject);
            MarkErrorsBecauseOfDetailBubbleDataMismatch(detailsInProject);
        }

        private void MarkErrorsBecauseOfDetailBubbleDataMismatch(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(MarkErrorsBecauseOfDetailBubbleDataMismatch)}");
            foreach (ViewDraftingModel viewDraftingModel in GetDetailsWithDetailBubbleDataMismatch(detailsInProject))
            {
                viewDraftingModel.HasErrors = true;
            }
        }

        /// <summary>
        /// Marks both kinds: details whose drafting view exists but is not placed on a detail
        /// sheet, and details with no drafting view of that name at all.
        /// </summary>
        private void MarkErrorsBecauseOfDetailsNotOnSheet(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(MarkErrorsBecauseOfDetailsNotOnSheet)}");
            foreach (ViewDraftingModel viewDraftingModel in GetDetailsNotOnSheet(detailsInProject, false))
            {
                viewDraftingModel.HasErrors = true;
            }
            foreach (ViewDraftingModel viewDraftingModel in GetDetailsNotOnSheet(detailsInProject, true))
            {
                viewDraftingModel.HasErrors = true;
            }
        }

        private void MarkErrorsBecauseOfDetailsNotExistInReferenceProject(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(MarkErrorsBecauseOfDetailsNotExistInReferenceProject)}");
            foreach (ViewDraftingModel viewDraftingModel in GetDetailsNotExistInReferenceProject(detailsInProject))
            {
                viewDraftingModel.HasErrors = true;
            }
        }

        /// <summary>
        /// The split entries are marked first; then every entry named "Invalid View Drafting" is
        /// removed, with an exact comparison, and the split entries are appended at the end of the
        /// list.
        /// </summary>
        private void MarkErrorsBecauseOfInvalidViewName(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(MarkErrorsBecauseOfInvalidViewName)}");
            List<ViewDraftingModel> detailsWithInvalidName = GetDetailsWithInvalidName(detailsInProject);
            foreach (ViewDraftingModel viewDraftingModel in detailsWithInvalidName)
            {
                viewDraftingModel.HasErrors = true;
            }
            detailsInProject.RemoveAll((ViewDraftingModel vdm) => Operators.CompareString(vdm.ViewDraftingName, "Invalid View Drafting", false) == 0);
            detailsInProject.AddRange(detailsWithInvalidName);
        }

        private List<ViewDraftingModel> GetDetailsWithInvalidName(List<ViewDraftingModel> detailsInProject)
        {
            // Split the bubbles of the invalid drafting view into one detail per detail id
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetDetailsWithInvalidName)}");

            string InvalidViewDC = "Invalid View Drafting";

            var query = from vdm in detailsInProject
                        where Operators.CompareString(vdm.ViewDraftingName, InvalidViewDC, false) == 0
                        select vdm;
            var temp = new List<ViewDraftingModel>();
            // Only the first entry with that name is split, in id order: bubbles with detail ids
            // B2, A1, A1 become "A1" holding two bubbles, then "B2" holding one.
            if (query.FirstOrDefault<ViewDraftingModel>() != null)
            {
                var groups = from vdm in query.FirstOrDefault<ViewDraftingModel>().DetailBubbles
                             group vdm by vdm.DetailId into a
                             select new { GroupName = a.Key, detailBubbleViews = a };
                var orderedGroups = groups.OrderBy(a => a.GroupName);

                foreach (var group in orderedGroups)
                {
                    ViewDraftingModel vdm = new ViewDraftingModel();
                    vdm.ViewDraftingName = group.GroupName;
                    foreach (DetailBubbleModel model in group.detailBubbleViews)
                    {
                        vdm.DetailBubbles.Add(model);
                    }
                    temp.Add(vdm);
                }
            }

            return temp;
        }

        /// <summary>
        /// Starts from the details not placed on any valid detail sheet in destinationDoc, matched
        /// with ViewDraftingModelComparer, and skips unnamed entries. With checkDetailNotCollected
        /// false it returns those whose drafting view exists there; with true, those with no
        /// drafting view of that name. Either way only details that have bubbles count.
        /// </summary>
        private List<ViewDraftingModel> GetDetailsNotOnSheet(List<ViewDraftingModel> detailsInProject, bool checkDetailNotCollected = false)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetDetailsNotOnSheet)}");

            List<ViewDraftingModel> retVal;
            if (destinationDoc == null)
            {
                retVal = new List<ViewDraftingModel>();
            }
            else
            {
                List<ViewDraftingModel> temp = new List<ViewDraftingModel>();
                DetailSettingsViewModel detailSettingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
                List<ViewSheet> existingDetailSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, detailSettingsViewModel);
                List<ViewSheet> retVal4 = new List<ViewSheet>();
                foreach (ViewSheet viewSheet in existingDetailSheets)
                {
                    // Sheets with an invalid id are left out before the placed details are looked
                    // up.
                    if (viewSheet.Id == ElementId.InvalidElementId)
                    {
                        continue;
                    }
                    retVal4.Add(viewSheet);
                }
                List<ViewDraftingModel> existingDetails = DetailSettingTools.GetExistingDetails(destinationDoc, retVal4);
                // Except also drops duplicates, so each detail appears at most once in the result.
                IEnumerable<ViewDraftingModel> retVal2 = detailsInProject.Except(existingDetails, new ViewDraftingModelComparer());
                FilteredElementCollector retVal3 = new FilteredElementCollector(destinationDoc).OfClass(typeof(ViewDrafting));
                foreach (ViewDraftingModel detailNotOnSheet in retVal2)
                {
                    if (Operators.CompareString(detailNotOnSheet.ViewDraftingName, "", false) == 0)
                    {
                        continue;
                    }
                    // The collector is enumerated again for every detail; names are compared
                    // exactly, so case differences count as a different view.
                    IEnumerable<ViewDrafting> source = from vd in (from vd in retVal3
                                                                   select vd).Cast<ViewDrafting>()
                                                       where Operators.CompareString(vd.Name, detailNotOnSheet.ViewDraftingName, false) == 0
                                                       select vd;

                    if (!checkDetailNotCollected)
                    {
                        if (source.Any<ViewDrafting>() && detailNotOnSheet.DetailBubbles.Any<DetailBubbleModel>())
                        {
                            temp.Add(detailNotOnSheet);
                        }
                    }
                    else
                    {
                        if (!source.Any<ViewDrafting>() && detailNotOnSheet.DetailBubbles.Any<DetailBubbleModel>())
                        {
                            temp.Add(detailNotOnSheet);
                        }
                    }
                }
                retVal = temp;
            }

            return retVal;
        }

        /// <summary>
        /// Reads the reference link from the stored settings, not from the SelReferenceProject
        /// property, which the local of that name hides. Returns the named details with bubbles
        /// that have no drafting view of the same name in the linked document; no link, or a link
        /// whose document cannot be resolved, gives an empty list.
        /// </summary>
        private List<ViewDraftingModel> GetDetailsNotExistInReferenceProject(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetDetailsNotExistInReferenceProject)}");
            List<ViewDraftingModel> retVal;
            List<ViewDraftingModel> retVal2 = new List<ViewDraftingModel>();

            DetailSettingsViewModel detailSettingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            RevitLinkModel SelReferenceProject = DetailSettingTools.GetSelReferenceProject(sourceDoc, lspecFile);
            Document refProjDoc = sourceDoc;
            if (SelReferenceProject is null)
            {
                retVal = retVal2;
            }
            else
            {
                Document linkDoc = ProjectTools.GetDocumentFromRevitLink(sourceDoc, SelReferenceProject);
                if (linkDoc is null)
                {
                    return retVal2;
                }
                refProjDoc = linkDoc;

                // Same exact, case-sensitive name match as GetDetailsNotOnSheet, but against the
                // linked reference document.
                FilteredElementCollector retVal3 = new FilteredElementCollector(refProjDoc).OfClass(typeof(ViewDrafting));
                foreach (ViewDraftingModel detailNotExistInProject in detailsInProject)
                {
                    if (Operators.CompareString(detailNotExistInProject.ViewDraftingName, "", false) == 0)
                    {
                        continue;
                    }
                    var source = from vd in (from vd in retVal3
                                             select vd).Cast<ViewDrafting>()
                                 where Operators.CompareString(vd.Name, detailNotExistInProject.ViewDraftingName, false) == 0
                                 select vd;
                    if (!source.Any<ViewDrafting>() && detailNotExistInProject.DetailBubbles.Any<DetailBubbleModel>())
                    {
                        retVal2.Add(detailNotExistInProject);
                    }
                }
                retVal = retVal2;
            }

            return retVal;
        }

        /// <summary>
        /// An empty detail name marks bubbles not assigned to any detail; such entries are returned
        /// as they are.
        /// </summary>
        private List<ViewDraftingModel> GetNonAssignedBubbles(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetNonAssignedBubbles)}");

            var retVal = new List<ViewDraftingModel>();
            foreach (ViewDraftingModel vdm in detailsInProject)
            {
                if (Operators.CompareString(vdm.ViewDraftingName, "", false) == 0)
                {
                    retVal.Add(vdm);
                }
            }

            return retVal;
        }

        /// <summary>
        /// A detail without any bubble counts as non-assigned, whatever its name.
        /// </summary>
        private List<ViewDraftingModel> GetNonAssignedDetails(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetNonAssignedDetails)}");
            var retVal = new List<ViewDraftingModel>();
            foreach (ViewDraftingModel vdm in detailsInProject)
            {
                if (!vdm.DetailBubbles.Any<DetailBubbleModel>())
                {
                    retVal.Add(vdm);
                }
            }
            return retVal;

        }

        /// <summary>
        /// For each viewport on the destination's detail sheets, finds the first detail whose name
        /// equals the viewport's View Name and compares its bubbles: a bubble's ViewPortNumber must
        /// equal the viewport's Detail Number, and its SheetNumber the viewport's Sheet Number.
        /// Example: a viewport with Detail Number 3 on sheet A-501 and a bubble reading 3 and A-502
        /// marks the detail.
        /// </summary>
        private List<ViewDraftingModel> GetDetailsWithDetailBubbleDataMismatch(List<ViewDraftingModel> detailsInProject)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetDetailsWithDetailBubbleDataMismatch)}");

            List<ViewDraftingModel> retVal = new List<ViewDraftingModel>();
            DetailSettingsViewModel detailSettingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            List<ViewSheet> existingDetailSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, detailSettingsViewModel);
            List<Viewport> viewPortsInSheets = DetailSettingTools.GetViewPortsInSheets(destinationDoc, existingDetailSheets);
            foreach (Viewport viewPort in viewPortsInSheets)
            {
                bool hasError = false;
                Parameter parameter = viewPort.LookupParameter("View Name");
                Parameter parameter2 = viewPort.LookupParameter("Detail Number");
                Parameter parameter3 = viewPort.LookupParameter("Sheet Number");
                // Viewports lacking any of the three parameters are skipped.
                if (parameter is null || parameter2 is null || parameter3 is null)
                {
                    continue;
                }
                var query = from vdm in detailsInProject
                            where Operators.CompareString(vdm.ViewDraftingName, parameter.AsValueString(), false) == 0
                            select vdm;
                var target = query.FirstOrDefault<ViewDraftingModel>();
                if (target is null)
                {
                    continue;
                }
                foreach (DetailBubbleModel detailBubbleModel in target.DetailBubbles)
                {
                    // After the first mismatch the detail is marked, added once for this viewport,
                    // and its remaining bubbles are not checked; a detail placed in several
                    // viewports can be added once per viewport, and callers only mark it or skip
                    // entries already taken.
                    if (hasError)
                    {
                        break;
                    }
                    Parameter parameter4 = detailBubbleModel.AnnoSym.LookupParameter("SheetNumber");
                    Parameter parameter5 = detailBubbleModel.AnnoSym.LookupParameter("ViewPortNumber");
                    if (Operators.CompareString(parameter2.AsValueString(), parameter5.AsValueString(), false) != 0 || Operators.CompareString(parameter3.AsValueString(), parameter4.AsValueString(), false) != 0)
                    {
                        target.HasErrors = true;
                        hasError = true;
                        retVal.Add(target);
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Builds the kept list category by category in a fixed order, then replaces the contents
        /// of the given list. A detail is taken by the first checked category containing it, and
        /// that category's text becomes its Condition; e.g. a detail with a bubble mismatch that is
        /// also missing from the reference project shows the mismatch text. With every flag off the
        /// list ends up empty.
        /// </summary>
        private void FilterDetailsByConditions(List<ViewDraftingModel> details)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(FilterDetailsByConditions)}");

            var temp = new List<ViewDraftingModel>();
            if (NoErrorsDetected)
            {
                // No errors means not marked, named, and holding at least one bubble; such details
                // get an empty Condition.
                var detailsWithoutErrors = details.Where((ViewDraftingModel vdm) => !vdm.HasErrors && Operators.CompareString(vdm.ViewDraftingName, "", false) != 0 && vdm.DetailBubbles.Any<DetailBubbleModel>()).ToList<ViewDraftingModel>();
                foreach (var detail in detailsWithoutErrors)
                {
                    if (!temp.Contains(detail))
                    {
                        detail.Condition = "";
                        temp.Add(detail);
                    }
                }
            }

            if (BubbleDataMismatch)
            {
                foreach (ViewDraftingModel detail in GetDetailsWithDetailBubbleDataMismatch(details))
                {
                    if (!temp.Contains(detail))
                    {
                        detail.Condition = "Detail bubble sheet number and/or viewport number do not match the actual sheet.";
                        temp.Add(detail);
                    }
                }
            }

            if (NonAssignedBubble)
            {
                foreach (ViewDraftingModel detail in GetNonAssignedBubbles(details))
                {
                    if (!temp.Contains(detail))
                    {
                        detail.Condition = "Non-assigned bubble.";
                        temp.Add(detail);
                    }
                }
            }

            if (NonAssignedDetail)
            {
                foreach (ViewDraftingModel detail in GetNonAssignedDetails(details))
                {
                    if (!temp.Contains(detail))
                    {
                        detail.Condition = "Non-assigned detail.";
                        temp.Add(detail);
                    }
                }
            }

            if (DetailCollectedNotOnSheet)
            {
                // With the default argument this is the category whose drafting view exists but is
                // not on a sheet; the next block passes true for details with no drafting view.
                foreach (ViewDraftingModel detail in GetDetailsNotOnSheet(details))
                {
                    if (!temp.Contains(detail))
                    {
                        detail.Condition = "Assigned detail has been collected but is not on a sheet.";
                        temp.Add(detail);
                    }
                }
            }

            if (AssignedDetailNotCollected)
            {
                foreach (ViewDraftingModel detail in GetDetailsNotOnSheet(details, true))
                {
                    if (!temp.Contains(detail))
                    {
                        detail.Condition = "Assigned detail has not been collected (no drafting view for the detail).";
                        temp.Add(detail);
                    }
                }
            }

            if (AssignedDetailNotInReferenceProject)
            {
                foreach (ViewDraftingModel detail in GetDetailsNotExistInReferenceProject(details))
                {
                    if (!temp.Contains(detail))
                    {
                        detail.Condition = "Assigned detail does not exist in the reference project.";
                        temp.Add(detail);
                    }
                }
            }

            // Cleared and refilled in place because RefreshDetails publishes this same list
            // object.
            details.Clear();
            details.AddRange(temp);

        }

        /// <summary>
        /// Reads the settings fresh, collects the viewports on the destination's detail sheets with
        /// the bubble list passed along, and turns them into detail entries through
        /// GetExistingDetails with its extra flag set.
        /// </summary>
        private List<ViewDraftingModel> GetErrorDetails(List<AnnotationSymbol> bubbles)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(GetErrorDetails)}");

            DetailSettingsViewModel detailSettingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            List<ViewSheet> existingDetailSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, detailSettingsViewModel);

            List<Viewport> viewPortsInSheets = DetailSettingTools.GetViewPortsInSheets(destinationDoc, existingDetailSheets, bubbles);
            return DetailSettingTools.GetExistingDetails(destinationDoc, viewPortsInSheets, true);
        }

        /// <summary>
        /// Rebuilds the view list from the owner views of the bubbles shown now, keeping the views
        /// that are not checked, one entry per distinct view title, sorted by title. If Details is
        /// empty, the old Views list is left as it is.
        /// </summary>
        private void RefreshViews()
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RefreshViews)}");

            if (!Details.Any<ViewDraftingModel>())
            {
                return;
            }
            var viewGroups = from dbm in Details.SelectMany((ViewDraftingModel vdm) => vdm.DetailBubbles)
                             where dbm.AnnoSymOwnerView != null
                             group dbm by dbm.AnnoSymOwnerView.ViewTitle into a
                             select new { GroupName = a.Key, detailBubbleViews = a };

            var orderedGroups = viewGroups.OrderBy(a => a.GroupName);

            // Unchecked entries are kept even if none of their bubbles is shown any more, while
            // checked entries whose views no longer own a shown bubble drop out. Example: old list
            // A checked, B unchecked, C checked, with shown bubbles owned by A and D, gives A, B,
            // D.
            var uncheckedViews = Views.Where((ViewModel v) => v.IsChecked != true).ToList<ViewModel>();
            // For a title that matches a kept unchecked entry, the old entry is used; new entries
            // are the owner view objects of the first bubble in each group.
            Views = new ObservableCollection<ViewModel>((from @group in orderedGroups
                                                         where !uncheckedViews.Any((ViewModel v) => v.ViewTitle == @group.GroupName)
                                                         select @group.detailBubbleViews.First<DetailBubbleModel>().AnnoSymOwnerView)
                                                        .Concat(uncheckedViews).OrderBy((ViewModel v) => v.ViewTitle));
            // Applies ShowAllViews to the rebuilt list through the coerce callback: when it is
            // true and no partial selection is pending, every entry, the kept unchecked ones
            // included, becomes checked.
            CoerceOnShowAllViewsChanged(this, ShowAllViews);
        }

        /// <summary>
        /// Selects the still-valid elements of SelDetailBubbles after activating the document by
        /// its path; bubbles whose elements were deleted are skipped. A null SelDetailBubbles
        /// returns before the document is activated.
        /// </summary>
        public void SelectBubbles(Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SelectBubbles)}");

            UIDocument uiDocument = new UIDocument(doc);
            List<ElementId> bubbleIds = new List<ElementId>();
            if (SelDetailBubbles == null)
            {
                return;
            }
            foreach (DetailBubbleModel detailBubbleModel in SelDetailBubbles)
            {
                if (detailBubbleModel.AnnoSym.IsValidObject)
                {
                    bubbleIds.Add(detailBubbleModel.AnnoSym.Id);
                }
            }

            uiDocument.Application.OpenAndActivateDocument(doc.PathName);
            uiDocument.Selection.SetElementIds(bubbleIds);


        }

        /// <summary>
        /// Asks Revit to show the still-valid bubble elements; when none remain, a warning is shown
        /// instead of calling ShowElements with an empty list.
        /// </summary>
        public void ShowBubbles(Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(ShowBubbles)}");

            UIDocument uiDocument = new UIDocument(doc);
            List<ElementId> bubbleIds = new List<ElementId>();
            if (SelDetailBubbles == null)
            {
                return;
            }
            foreach (DetailBubbleModel detailBubbleModel in SelDetailBubbles)
            {
                if (detailBubbleModel.AnnoSym.IsValidObject)
                {
                    bubbleIds.Add(detailBubbleModel.AnnoSym.Id);
                }
            }

            if (bubbleIds.Count != 0)
            {
                uiDocument.ShowElements(bubbleIds);
            }
            else
            {
                MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        /// <summary>
        /// After a yes answer, deletes all bubbles of each selected detail in one transaction on
        /// doc, then removes, in separate transactions, the viewports of details left with no
        /// bubbles, and finally rebuilds Details. Every failure is logged and they are reported
        /// together in one warning.
        /// </summary>
        public void RemoveBubblesWithinSelDetails(Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RemoveBubblesWithinSelDetails)}");


            if (MessageBox.Show("Remove all bubbles inside (" + Conversions.ToString(SelDetails.Count) + ") selected 'Details' from project?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                bool flag = false;
                using (Transaction transaction = new Transaction(doc, "Remove Details"))
                {
                    transaction.Start();
                    foreach (ViewDraftingModel viewDraftingModel in SelDetails)
                    {
                        // Bubbles whose elements are already gone are left out of the delete, but
                        // they are still cleared from the model when the delete succeeds.
                        List<ElementId> ids = new List<ElementId>();
                        foreach (DetailBubbleModel detailBubbleModel in viewDraftingModel.DetailBubbles)
                        {
                            if (detailBubbleModel.AnnoSym.IsValidObject)
                            {
                                ids.Add(detailBubbleModel.AnnoSym.Id);
                            }
                        }
                        // Each detail's delete is tried on its own so one failure does not stop
                        // the rest; a detail whose delete threw keeps its bubble list and so is
                        // not passed to RemoveDetail below.
                        try
                        {
                            doc.Delete(ids);
                            viewDraftingModel.DetailBubbles.Clear();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            Exception error = ex;
                            flag = true;

                            Logger.LogWarning(error);
                            ProjectData.ClearProjectError();
                        }
                    }
                    // Committed even when some deletes failed, which keeps the deletes that
                    // worked.
                    transaction.Commit();
                }

                // RemoveDetail opens its own transaction on destinationDoc, so it runs only after
                // the transaction above has been disposed.
                foreach (ViewDraftingModel viewDraftingModel2 in SelDetails)
                {
                    if (!viewDraftingModel2.DetailBubbles.Any<DetailBubbleModel>())
                    {
                        bool flag2 = RemoveDetail(viewDraftingModel2);
                        // Once a failure is recorded it stays recorded; a later success cannot
                        // clear it.
                        if (!flag)
                        {
                            flag = flag2;
                        }
                    }
                }

                if (flag)
                {
                    MessageBox.Show("Some elements cannot be removed due to dependencies or constraints.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
                RefreshDetails();
            }
        }

        /// <summary>
        /// Deletes the first viewport on the destination's detail sheets whose view name equals the
        /// detail's name and drops the detail from Details; the loop stops after that one attempt,
        /// whether it succeeded or not. Returns true only if the delete threw; with no matching
        /// viewport it returns false and Details is unchanged.
        /// </summary>
        private bool RemoveDetail(ViewDraftingModel vdm)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RemoveDetail)}");
            bool hasError = false;
            DetailSettingsViewModel detailSettingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile);
            using (Transaction t = new Transaction(destinationDoc, "Remove Detail Bubbles"))
            {
                t.Start();
                List<ViewSheet> existingDetailSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, detailSettingsViewModel);
                List<Viewport> viewPortsInSheets = DetailSettingTools.GetViewPortsInSheets(destinationDoc, existingDetailSheets);
                foreach (Viewport viewPort in viewPortsInSheets)
                {
                    Element element = destinationDoc.GetElement(viewPort.ViewId);
                    if (element.Name != vdm.ViewDraftingName)
                    {
                        continue;
                    }
                    try
                    {
                        // Details loses the entry only after the viewport delete succeeds; a
                        // thrown delete leaves it listed.
                        destinationDoc.Delete(viewPort.Id);
                        Details.Remove(vdm);
                        break;
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        Exception error = ex;
                        hasError = true;

                        Logger.LogWarning(error);
                        ProjectData.ClearProjectError();
                        break;
                    }
                }
                t.Commit();
            }
            return hasError;
        }

        /// <summary>
        /// After a yes answer, deletes each selected bubble in one transaction and removes it from
        /// SelDetail's bubble list. If SelDetail ends up empty, its viewport goes through
        /// RemoveDetail; failures are logged and reported in one warning, and Details is rebuilt.
        /// </summary>
        public void RemoveSelBubbles(Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(RemoveSelBubbles)}");


            if (MessageBox.Show("Remove (" + Conversions.ToString(SelDetailBubbles.Count) + ") selected detail bubbles?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                bool flag = false;
                using (Transaction transaction = new Transaction(doc, "Remove Detail Bubbles"))
                {
                    transaction.Start();
                    foreach (DetailBubbleModel detailBubbleModel in SelDetailBubbles)
                    {

                        try
                        {
                            doc.Delete(detailBubbleModel.AnnoSym.Id);

                            SelDetail.DetailBubbles.Remove(detailBubbleModel);
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            Exception error = ex;
                            flag = true;

                            Logger.LogWarning(error);
                            ProjectData.ClearProjectError();
                        }
                    }
                    // Committed even when some deletes failed, keeping the bubbles that were
                    // removed.
                    transaction.Commit();
                }
                if (!SelDetail.DetailBubbles.Any<DetailBubbleModel>())
                {
                    bool flag2 = RemoveDetail(SelDetail);
                    if (!flag)
                    {
                        flag = flag2;
                    }
                }
                if (flag)
                {
                    MessageBox.Show("Some elements cannot be removed due to dependencies or constraints.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
                RefreshDetails();
            }
        }

        /// <summary>
        /// Selects viewports rather than drafting views: it reloads MasterViewports, keeps each
        /// viewport whose View Name equals the name of any selected detail, then activates the
        /// document and selects them.
        /// </summary>
        public void SelectDetails(Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SelectDetails)}");
            UIDocument uiDocument = new UIDocument(doc);
            List<ElementId> viewIds = new List<ElementId>();
            if (SelDetails == null)
            {
                return;
            }

            RefreshViewPorts();
            foreach (Viewport vp in MasterViewports)
            {
                Parameter parameter = vp.LookupParameter("View Name");
                if (parameter is null)
                {
                    continue;
                }

                var query = from vdm in SelDetails
                            where Operators.CompareString(vdm.ViewDraftingName, parameter.AsValueString(), false) == 0
                            select vdm;
                var targetDetails = query.ToList<ViewDraftingModel>();
                if (!targetDetails.Any<ViewDraftingModel>())
                {
                    continue;
                }
                viewIds.Add(vp.Id);
            }

            uiDocument.Application.OpenAndActivateDocument(doc.PathName);
            uiDocument.Selection.SetElementIds(viewIds);
        }

        /// <summary>
        /// Same viewport matching as SelectDetails, but zooms to them with ShowElements, only when
        /// at least one matched, and without activating the document first.
        /// </summary>
        public void ShowDetails(Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(ShowDetails)}");
            UIDocument uiDocument = new UIDocument(doc);
            List<ElementId> viewIds = new List<ElementId>();
            if (SelDetails == null)
            {
                return;
            }

            RefreshViewPorts();
            foreach (Viewport vp in MasterViewports)
            {
                Parameter parameter = vp.LookupParameter("View Name");
                if (parameter is null)
                {
                    continue;
                }

                var query = from vdm in SelDetails
                            where Operators.CompareString(vdm.ViewDraftingName, parameter.AsValueString(), false) == 0
                            select vdm;

                var targetDetails = query.ToList();
                if (!targetDetails.Any<ViewDraftingModel>())
                {
                    continue;
                }
                viewIds.Add(vp.Id);
            }

            if(viewIds.Count != 0)
            {
                uiDocument.ShowElements(viewIds);
            }

        }

        /// <summary>
        /// Collects the still-valid bubbles of every selected detail, opens the document through
        /// ProjectTools and selects them; a null entry in SelDetails ends the method before
        /// anything is selected.
        /// </summary>
        public void SelectBubblesWithinSelDetails(Document doc)
        {
            Logger.LogDebug($"{nameof(DetailBrowserViewModel)}.{nameof(SelectBubblesWithinSelDetails)}");
            UIDocument uiDocument = new UIDocument(doc);
            List<ElementId> bubbleIds = new List<ElementId>();
            if (SelDetails == null)
            {
                return;
            }
            foreach (ViewDraftingModel viewDraftingModel in SelDetails)
            {
                if (viewDraftingModel == null)
                {
                    return;
                }
                foreach (DetailBubbleModel detailBubbleModel in viewDraftingModel.DetailBubbles)
                {
                    if (detailBubbleModel.AnnoSym.IsValidObject)
                    {
                        bubbleIds.Add(detailBubbleModel.AnnoSym.Id);
                    }
                }
            }

            ProjectTools.SafelyOpenDocument(uiDocument.Application, doc.PathName, true);

            uiDocument.Selection.SetElementIds(bubbleIds);
        }

        #region Constructors

        /// <summary>
        /// The collections are created before the master switches are set because the ShowAllViews
        /// callbacks read Views and several can-execute checks read SelDetails. Details are loaded
        /// only when the settings pass IsSettingGood; otherwise the browser starts empty with
        /// ErrorMessage filled.
        /// </summary>
        public DetailBrowserViewModel(Document sourceDoc, Document destinationDoc, DetailBrowserHandler handler, ExternalEvent exEvent)
        {
            isPartialSelection = false;
            this.sourceDoc = sourceDoc;
            this.destinationDoc = destinationDoc;
            this.m_Handler = handler;
            this.m_ExEvent = exEvent;
            // Resolved before IsSettingGood and RefreshDetailBrowser, which pass it to the
            // settings lookups.
            this.lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.sourceDoc);

            SelDetails = new ObservableCollection<ViewDraftingModel>();

            SelDetailBubbles = new ObservableCollection<DetailBubbleModel>();
            Details = new ObservableCollection<ViewDraftingModel>();
            Views = new ObservableCollection<ViewModel>();
            MasterBubbles = new ObservableCollection<AnnotationSymbol>();
            MasterViewports = new ObservableCollection<Viewport>();
            // Views is still empty here, so both ShowAllViews callbacks return without touching
            // any entry.
            ShowAllViews = true;
            // Copies true to all seven condition flags, so the first refresh includes every
            // category.
            ShowAllConditions = true;
            if (IsSettingGood())
            {
                RefreshDetailBrowser();
            }
            // Set after the first refresh, so that refresh runs with active-view-only off.
            ActiveViewOnly = false;

            // Null and empty searches are treated alike by RefreshDetails, so this only gives the
            // bound text box an empty string.
            SearchDetail = "";
        }
        #endregion
    }


}
