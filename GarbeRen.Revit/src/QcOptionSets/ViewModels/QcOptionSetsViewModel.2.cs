/*
 * Backs a Revit QC option set panel. Its grid items and flags are WPF dependency properties,
 * loaded from a data service that is created whenever a new LspecFile path is assigned. Relay
 * commands cover analysis, status marking, add/copy/edit/delete and bulk checking, and most are
 * disabled while IsAnalyzing is true. Commands act on the checked rows when any are checked,
 * otherwise on the highlighted row. Analysis is handed to a Revit external event whose handler
 * receives this view model. Each item's IsSelected is watched through a shared property descriptor
 * so HasSelectedItems stays current for the commands' enable checks.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Input;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.QcOptionSets.Services;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common.Interfaces;

namespace GarbeRen.Revit.QcOptionSets.ViewModels
{
    /// <summary>
    /// Derives from DependencyObject so the properties below raise binding change notifications
    /// through the WPF property system; access to a DependencyObject is tied to the thread that
    /// created it.
    /// </summary>
    public class QcOptionSetsViewModel : System.Windows.DependencyObject
    {
        #region Static Fields

        /// <summary>
        /// Resolved once for OptSet.IsSelectedProperty and shared by every instance;
        /// OnItemsCollectionChanged uses it to attach and detach the per-item selection callback.
        /// </summary>
        private static readonly System.ComponentModel.DependencyPropertyDescriptor _isSelectedDescriptor =
            System.ComponentModel.DependencyPropertyDescriptor.FromProperty(OptSet.IsSelectedProperty, typeof(OptSet));

        #endregion

        #region Instance Fields

        /// <summary>
        /// Backing field for LspecFile; ClearState writes it directly to reset it without running
        /// the setter's reload.
        /// </summary>
        private string _lspecFile;

        internal readonly IMessageBoxService messageBoxService;
        /// <summary>
        /// Replaced by the LspecFile setter and nulled by ClearState; LoadQcItems and the Mark,
        /// Add, Copy, Edit and Delete paths return early while it is null.
        /// </summary>
        private IQcOptionSetDataService _dataService;

        /// <summary>
        /// The handler is given this view model in the constructor, and _analyzeEvent wraps it so
        /// Revit runs it after AnalyzeQcExecute raises the event.
        /// </summary>
        private QcAnalyzeHandler _analyzeHandler;
        private ExternalEvent _analyzeEvent;

        /// <summary>
        /// Created once in the constructor and exposed through read-only properties, so bindings
        /// always see the same command instances.
        /// </summary>
        private ICommand _analyzeQcCommand;
        private ICommand _markVerifiedCommand;
        private ICommand _markRecheckRequiredCommand;
        private ICommand _addQcCommand;
        private ICommand _copyQcCommand;
        private ICommand _editQcCommand;
        private ICommand _deleteQcCommand;
        private ICommand _checkAllQcCommand;
        private ICommand _uncheckAllQcCommand;

        #endregion

        #region Dependency Properties

        /// <summary>
        /// Registered without default metadata, so its default is null; the constructor assigns a
        /// fresh collection per instance before anything subscribes to it or adds to it.
        /// </summary>
        public static readonly System.Windows.DependencyProperty QcOptionSetItemsProperty =
            System.Windows.DependencyProperty.Register("QcOptionSetItems",
                typeof(ObservableCollection<QcOptionSetItem>),
                typeof(QcOptionSetsViewModel));

        /// <summary>
        /// Set true by AnalyzeQcExecute; every command except Check All and Uncheck All is disabled
        /// while it is true.
        /// </summary>
        public static readonly System.Windows.DependencyProperty IsAnalyzingProperty =
            System.Windows.DependencyProperty.Register("IsAnalyzing", typeof(bool), typeof(QcOptionSetsViewModel));

        /// <summary>
        /// True when the last load returned at least one item; it makes AnalyzeQcExecute ask for
        /// confirmation before analysing again.
        /// </summary>
        public static readonly System.Windows.DependencyProperty HasQcDataProperty =
            System.Windows.DependencyProperty.Register("HasQcData", typeof(bool), typeof(QcOptionSetsViewModel));

        /// <summary>
        /// Reset to 0 by the constructor and at each analysis start; nothing in this class advances
        /// it.
        /// </summary>
        public static readonly System.Windows.DependencyProperty AnalyzeProgressProperty =
            System.Windows.DependencyProperty.Register("AnalyzeProgress", typeof(int), typeof(QcOptionSetsViewModel));

        /// <summary>
        /// Reset to empty by LoadQcItems, ClearState and AnalyzeQcExecute; nothing in this class
        /// sets a non-empty value.
        /// </summary>
        public static readonly System.Windows.DependencyProperty ReAnalysisNoteProperty =
            System.Windows.DependencyProperty.Register("ReAnalysisNote", typeof(string), typeof(QcOptionSetsViewModel));

        /// <summary>
        /// Cached result of UpdateHasSelectedItems, so the Mark and Delete can-execute checks read
        /// a flag instead of scanning the grid.
        /// </summary>
        public static readonly System.Windows.DependencyProperty HasSelectedItemsProperty =
            System.Windows.DependencyProperty.Register("HasSelectedItems", typeof(bool), typeof(QcOptionSetsViewModel));

        /// <summary>
        /// The highlighted row, kept apart from the checkbox selection; it is the single target
        /// when nothing is checked.
        /// </summary>
        public static readonly System.Windows.DependencyProperty HighlightedItemProperty =
            System.Windows.DependencyProperty.Register("HighlightedItem", typeof(QcOptionSetItem),
                typeof(QcOptionSetsViewModel));

        #endregion

        #region CLR Properties

        public ObservableCollection<QcOptionSetItem> QcOptionSetItems
        {
            get => (ObservableCollection<QcOptionSetItem>)GetValue(QcOptionSetItemsProperty);
            set => SetValue(QcOptionSetItemsProperty, value);
        }

        public bool IsAnalyzing
        {
            get => Conversions.ToBoolean(GetValue(IsAnalyzingProperty));
            set => SetValue(IsAnalyzingProperty, value);
        }

        public bool HasQcData
        {
            get => Conversions.ToBoolean(GetValue(HasQcDataProperty));
            set => SetValue(HasQcDataProperty, value);
        }

        public int AnalyzeProgress
        {
            get => Conversions.ToInteger(GetValue(AnalyzeProgressProperty));
            set => SetValue(AnalyzeProgressProperty, value);
        }

        public string ReAnalysisNote
        {
            get => Conversions.ToString(GetValue(ReAnalysisNoteProperty));
            set => SetValue(ReAnalysisNoteProperty, value);
        }

        public bool HasSelectedItems
        {
            get => Conversions.ToBoolean(GetValue(HasSelectedItemsProperty));
            set => SetValue(HasSelectedItemsProperty, value);
        }

        public QcOptionSetItem HighlightedItem
        {
            get => (QcOptionSetItem)GetValue(HighlightedItemProperty);
            set => SetValue(HighlightedItemProperty, value);
        }

        internal string LspecFile
        {
            get => _lspecFile;
            set
            {
                // Compared case-insensitively, so assigning the same path in different letter case
                // neither rebuilds the service nor reloads the grid.
                if (string.Equals(_lspecFile, value, StringComparison.OrdinalIgnoreCase)) return;
                _lspecFile = value;
                // A null or empty value is stored but keeps the current data service and items as
                // they are; ClearState is what drops them.
                if (!string.IsNullOrEmpty(value))
                {
                    _dataService = new GarbeRenXmlQcOptionSetDataService(value);
                    LoadQcItems();
                }
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Refreshes the grid from the data service and keeps the highlight by code, not by object.
        /// Called by the LspecFile setter and after add, copy, edit and delete.
        /// </summary>
        internal void LoadQcItems()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel), nameof(LoadQcItems)));
            if (dataService == null)
                return;

            // Captured first because the highlight is set to null below and the old object will
            // not be in the refreshed collection.
            var previousHighlightedCode = HighlightedItem?.Code;
            var fetchedItems = dataService.GetAll();
            var state = ResolveDisplayState(fetchedItems, previousHighlightedCode);

            // Clearing raises CollectionChanged, which recomputes HasSelectedItems; each Add below
            // does the same and attaches the selection callback to the new item.
            QcOptionSetItems.Clear();
            // Clear before populating so highlight can be re-applied cleanly after a refresh.
            HighlightedItem = null;
            ReAnalysisNote = string.Empty;

            foreach (var item in state.Items)
                QcOptionSetItems.Add(item);

            HasQcData = state.HasQcData;
            // Assigned after the items are in the collection so the highlighted object is one the
            // grid contains; stays null when the previous code is no longer present.
            HighlightedItem = state.HighlightedItem;
        }

        /// <summary>
        /// Clears per-document state so stale data from the previously-open document
        /// is not shown while waiting for ItemsSource to be re-created with a new LspecFile.
        /// </summary>
        internal void ClearState()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel), nameof(ClearState)));
            // Written to the field so the setter's reload is skipped; because "" differs from any
            // non-empty path, later assigning the same file as before still builds a service and
            // loads.
            _lspecFile = "";
            _dataService = null;
            // Runs after the service is nulled, so nothing reloads the grid until a new LspecFile
            // is assigned.
            QcOptionSetItems.Clear();
            HasQcData = false;
            HighlightedItem = null;
            ReAnalysisNote = string.Empty;
        }

        /// <summary>
        /// Pure computation of the QC display state from a freshly fetched list and a previously-highlighted code.
        /// Separated from <see cref="LoadQcItems"/> so it can be tested without UI dependencies or a live
        /// <see cref="IQcOptionSetDataService"/> connection.
        /// </summary>
        internal static QcDisplayState ResolveDisplayState(List<QcOptionSetItem> fetchedItems,
            string previousHighlightedCode)
        {
            // A null fetch becomes an empty list, so HasQcData ends up false and no highlight is
            // chosen instead of throwing.
            var state = new QcDisplayState
            {
                Items = fetchedItems ?? new List<QcOptionSetItem>()
            };

            state.HasQcData = state.Items.Count > 0;
            state.HighlightedItem = null;
            // Matching is case-insensitive and takes the first match; e.g. previous code "qc-1"
            // with fetched codes "QC-1" and "QC-2" highlights the new "QC-1" object. A null or
            // empty previous code leaves the highlight null.
            if (!string.IsNullOrEmpty(previousHighlightedCode))
                state.HighlightedItem = state.Items.FirstOrDefault(x =>
                    string.Equals(x.Code, previousHighlightedCode, StringComparison.OrdinalIgnoreCase));

            return state;
        }

        /// <summary>
        /// Result bundle of ResolveDisplayState; LoadQcItems copies its three values into the
        /// dependency properties.
        /// </summary>
        internal class QcDisplayState
        {
            public List<QcOptionSetItem> Items { get; set; }
            public QcOptionSetItem HighlightedItem { get; set; }
            public bool HasQcData { get; set; }
        }

        #endregion

        #region Data Service

        /// <summary>
        /// Read by the commands instead of the field; the save lambdas in the Mark commands call it
        /// per item, so they use whichever service is current at that moment.
        /// </summary>
        internal IQcOptionSetDataService dataService => _dataService;

        #endregion

        #region Analyze QC Command

        public ICommand AnalyzeQcCommand => _analyzeQcCommand;

        private void AnalyzeQcExecute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel), nameof(AnalyzeQcExecute)));
            // Guards against a second run while one is pending, on top of the command's
            // can-execute check.
            if (IsAnalyzing)
                return;

            // Confirmation is asked only when results already exist; declining leaves the grid
            // untouched.
            if (HasQcData &&
                !messageBoxService.ShowConfirmation("Are you sure you want to re-analyze?",
                    "Confirm Re-Analyze", "Yes, Re-Analyze"))
                return;

            // Clear before dispatching so stale rows are not visible while the background task runs.
            // LoadQcItems populates with the real results once the task completes.
            QcOptionSetItems.Clear();
            HasQcData = false;

            // Set before raising so the can-execute checks disable the other commands while the
            // handler is pending.
            IsAnalyzing = true;
            AnalyzeProgress = 0;
            ReAnalysisNote = string.Empty;
            // Raise only queues the request; Revit calls the handler later in a valid API context,
            // so this method returns before any analysis runs.
            _analyzeEvent.Raise();
        }

        #endregion

        #region Mark Status Commands

        /// <summary>
        /// Writes all three review fields together; ApplyStatusToItems reuses it with saved
        /// previous values to roll an item back.
        /// </summary>
        internal static void ApplyStatusChange(QcOptionSetItem item, QcReviewStatus status, string reviewedBy,
            DateTime reviewedDate)
        {
            item.Status = status;
            item.ReviewedBy = reviewedBy;
            item.ReviewedDate = reviewedDate;
        }

        /// <summary>
        /// Applies a status change to each item, attempts to persist it, and reverts items whose save
        /// fails. Returns the items that failed to save. Items that were saved are deselected (via
        /// <see cref="OptSet.IsSelected"/>).
        /// </summary>
        internal static List<QcOptionSetItem> ApplyStatusToItems(
            IEnumerable<QcOptionSetItem> items,
            QcReviewStatus status,
            string reviewedBy,
            DateTime reviewedDate,
            Func<QcOptionSetItem, bool> save)
        {
            // Trace with three items where the second save returns false: the first and third keep
            // the new status and are unchecked, the second gets its old status, reviewer and date
            // back and is the only entry returned.
            var failed = new List<QcOptionSetItem>();
            foreach (var item in items)
            {
                // Captured per item before mutation so a failed save can restore exactly the
                // values that were there.
                var prevStatus = item.Status;
                var prevReviewedBy = item.ReviewedBy;
                var prevReviewedDate = item.ReviewedDate;

                ApplyStatusChange(item, status, reviewedBy, reviewedDate);

                // Unchecking a saved item fires the IsSelected callback, so HasSelectedItems drops
                // to false once every checked item has saved; failed items keep their check state,
                // which leaves them ready to retry.
                if (save(item))
                    item.IsSelected = false;
                else
                {
                    ApplyStatusChange(item, prevStatus, prevReviewedBy, prevReviewedDate);
                    failed.Add(item);
                }
            }

            return failed;
        }

        public ICommand MarkVerifiedCommand => _markVerifiedCommand;

        public ICommand MarkRecheckRequiredCommand => _markRecheckRequiredCommand;

        /// <summary>
        /// Stamps the current Windows user name and local time; an empty target list saves nothing
        /// and shows no warning.
        /// </summary>
        private void MarkVerifiedExecute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel), nameof(MarkVerifiedExecute)));
            if (dataService == null)
                return;

            var targetItems = GetTargetItems();
            var failed = ApplyStatusToItems(targetItems, QcReviewStatus.Verified, Environment.UserName,
                DateTime.Now, x => dataService.SaveStatus(x));
            // Only a count is reported; failed items were already reverted in place by
            // ApplyStatusToItems, and the grid is not reloaded.
            if (failed.Any())
                ShowWarning(string.Format("Failed to save verified status for {0} item(s).", failed.Count),
                    "Save Error");
        }

        /// <summary>
        /// Same flow as MarkVerifiedExecute, with RecheckRequired as the status written.
        /// </summary>
        private void MarkRecheckRequiredExecute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel),
                nameof(MarkRecheckRequiredExecute)));
            if (dataService == null)
                return;

            var targetItems = GetTargetItems();
            var failed = ApplyStatusToItems(targetItems, QcReviewStatus.RecheckRequired, Environment.UserName,
                DateTime.Now, x => dataService.SaveStatus(x));
            if (failed.Any())
                ShowWarning(
                    string.Format("Failed to save recheck-required status for {0} item(s).", failed.Count),
                    "Save Error");
        }

        #endregion

        #region Add / Copy / Edit / Delete QC Commands

        /// <summary>
        /// Stamps the review-history fields on a freshly created QC option set before it is saved.
        /// </summary>
        internal static void InitializeNewItemMetadata(QcOptionSetItem item, string reviewedBy, DateTime reviewedDate)
        {
            // A new item starts as New and not stale whatever values the dialog left on the
            // object.
            item.Status = QcReviewStatus.New;
            item.IsStale = false;
            item.ReviewedBy = reviewedBy;
            item.ReviewedDate = reviewedDate;
        }

        /// <summary>
        /// Updates the who/when review stamp. Status and staleness are <i>not</i> set here; the caller
        /// carries them over from the original item.
        /// </summary>
        internal static void UpdateEditMetadata(QcOptionSetItem item, string reviewedBy, DateTime reviewedDate)
        {
            item.ReviewedBy = reviewedBy;
            item.ReviewedDate = reviewedDate;
        }

        /// <summary>
        /// Shallow-copies the OptSet dialog's editable fields (Code, Name, Description, ForMaterials) from a
        /// source item onto a fresh <see cref="QcOptionSetItem"/>, intentionally leaving review-history fields
        /// (Status, IsStale, ReviewedBy, ReviewedDate) at their defaults so they are never copied over.
        /// Used to seed the dialog for Copy and Edit.
        /// </summary>
        internal static QcOptionSetItem SeedCopyItem(QcOptionSetItem source)
        {
            // OptSels are not carried here; Copy and Edit pass them to the dialog separately as
            // SelectedOptSels.
            var item = new QcOptionSetItem(source.Code, source.Name);
            item.Description = source.Description;
            item.ForMaterials = source.ForMaterials;
            return item;
        }

        /// <summary>
        /// Case-insensitive check for another item already using <paramref name="code"/>, optionally ignoring
        /// one item by code (e.g. the item being edited in place, whose own code is unchanged).
        /// </summary>
        internal static bool IsDuplicateCode(string code, IEnumerable<QcOptionSetItem> items,
            string excludeCode = null)
        {
            // An item is a duplicate when its code equals the candidate and does not equal
            // excludeCode. Editing "A1" with excludeCode "A1": keeping "a1" matches only the
            // excluded code, so false; renaming to an existing "B2" gives true. Any other item
            // sharing the excluded code is ignored as well.
            return items.Any(x =>
                string.Equals(x.Code, code, StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(x.Code, excludeCode, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Builds the dialog/save mode for an Add: blank seed, no selections preserved,
        /// full duplicate-code check.
        /// </summary>
        internal static QcOptSetDialogRequest BuildAddRequest()
        {
            // Original is a blank item here and for Copy, not null; only the Edit path passes
            // Original on to the data service.
            return new QcOptSetDialogRequest
            {
                CommandName = nameof(AddQcExecute),
                ErrorVerb = "adding",
                Original = new QcOptionSetItem(),
                Seed = new QcOptionSetItem(),
                SelectedOptSels = null,
                ExcludeCode = null,
                FailureMessage = "Failed to add QC option set.",
                IsEdit = false
            };
        }

        /// <summary>
        /// Builds the dialog/save mode for a Copy: seeded from the source item,
        /// its current OptSel associations preserved as checked selections, full duplicate-code check
        /// (no item excluded).
        /// </summary>
        internal static QcOptSetDialogRequest BuildCopyRequest(QcOptionSetItem source)
        {
            return new QcOptSetDialogRequest
            {
                CommandName = nameof(CopyQcExecute),
                ErrorVerb = "copying",
                Original = new QcOptionSetItem(),
                Seed = SeedCopyItem(source),
                SelectedOptSels = source.OptSels.ToList(),
                ExcludeCode = null,
                FailureMessage = "Failed to copy QC option set.",
                IsEdit = false
            };
        }

        /// <summary>
        /// Builds the dialog/save mode for an Edit: <paramref name="source"/> is the original item and
        /// the basis of the seed the dialog edits. Excludes the item being edited from the duplicate-code check.
        /// </summary>
        internal static QcOptSetDialogRequest BuildEditRequest(QcOptionSetItem source)
        {
            // Original is the live grid item, given to both the dialog and dataService.Edit, while
            // the dialog edits the seed copy.
            return new QcOptSetDialogRequest
            {
                CommandName = nameof(EditQcExecute),
                ErrorVerb = "editing",
                Original = source,
                Seed = SeedCopyItem(source),
                SelectedOptSels = source.OptSels.ToList(),
                ExcludeCode = source.Code,
                FailureMessage = "Failed to save QC option set changes.",
                IsEdit = true
            };
        }

        /// <summary>
        /// Resolves the item(s) targeted by a command: the checked items in the grid if
        /// any are checked, otherwise the single highlighted item.
        /// Returns empty only if nothing is checked and no item is highlighted.
        /// </summary>
        private List<QcOptionSetItem> GetTargetItems()
        {
            // Checked rows take priority; e.g. with two rows checked and a third highlighted, the
            // two checked rows are returned and the highlight is ignored.
            var checked_ = QcOptionSetItems.Where(x => x.IsSelected).ToList();
            if (checked_.Any()) return checked_;
            if (HighlightedItem != null) return new List<QcOptionSetItem> { HighlightedItem };
            return new List<QcOptionSetItem>();
        }

        private void ShowWarning(string message, string caption)
        {
            messageBoxService.Show(message, caption, System.Windows.MessageBoxButton.OK,
                System.Windows.MessageBoxImage.Warning);
        }

        public ICommand AddQcCommand => _addQcCommand;

        public ICommand CopyQcCommand => _copyQcCommand;

        /// <summary>
        /// Shared Add/Copy/Edit orchestration: shows the option set dialog, stamps the review history
        /// and saves the result through the data service.
        /// </summary>
        private void RunOptSetDialog(QcOptSetDialogRequest request)
        {
            if (dataService == null)
                return;

            // The seed is assigned as tmpOptSet and read back from the same property when the
            // dialog is confirmed.
            var dialog = new EditOptSet
            {
                lspecFile = LspecFile,
                OriginalOptSet = request.Original,
                tmpOptSet = request.Seed,
                IsRevitProject = true
            };
            // Passing the preserved OptSel list marks those associations as selected in the
            // groups; Add passes null so nothing starts selected.
            if (request.SelectedOptSels != null)
                dialog.OptGroups = GarbeRenXml.GetOptGroups(LspecFile, request.SelectedOptSels, null, true);
            else
                dialog.OptGroups = GarbeRenXml.GetOptGroups(LspecFile, null, null, true);

            // Taken at dialog open; the duplicate check runs against this list, with the edited
            // item's own code excluded for Edit.
            var existing = QcOptionSetItems.ToList();
            dialog.DuplicateCodeCheck = tmpOptSet =>
                IsDuplicateCode(tmpOptSet.Code, existing, request.ExcludeCode);

            // ShowDialog returns a nullable bool, so cancel or close (false or null) skips saving
            // and reloading.
            if (dialog.ShowDialog() == true)
            {
                var saved = (QcOptionSetItem)dialog.tmpOptSet;
                bool ok;
                if (request.IsEdit)
                {
                    // Only the who/when stamp is refreshed; status and staleness are copied from
                    // the original so editing content does not reset the review state.
                    UpdateEditMetadata(saved, Environment.UserName, DateTime.Now);
                    saved.Status = request.Original.Status;
                    saved.IsStale = request.Original.IsStale;
                    ok = dataService.Edit(request.Original, saved);
                }
                else
                {
                    // Add and Copy both start as New, so a copy never inherits the source's review
                    // history.
                    InitializeNewItemMetadata(saved, Environment.UserName, DateTime.Now);
                    ok = dataService.Add(saved);
                }

                if (!ok)
                    ShowWarning(request.FailureMessage, "Save Error");
                // Reloads even after a failed save so the grid shows what the data service holds.
                LoadQcItems();
            }

            // Runs after both confirm and cancel, clearing the dialog's DataContext before it goes
            // out of scope.
            dialog.DataContext = null;
        }

        private void AddQcExecute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel), nameof(AddQcExecute)));
            try
            {
                RunOptSetDialog(BuildAddRequest());
            }
            catch (Exception ex)
            {
                // The exception is shown and logged rather than propagated, with the Visual Basic
                // runtime's error state set around the reporting and cleared afterwards.
                ProjectData.SetProjectError(ex);
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("adding QC option set");
                Logger.LogError(nameof(AddQcExecute), ex);
                ProjectData.ClearProjectError();
            }
        }

        private void CopyQcExecute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel), nameof(CopyQcExecute)));
            try
            {
                // The can-execute check enables Copy only for exactly one target; a null result
                // (nothing targeted) just returns.
                var source = GetTargetItems().FirstOrDefault();
                if (source == null) return;
                RunOptSetDialog(BuildCopyRequest(source));
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("copying QC option set");
                Logger.LogError(nameof(CopyQcExecute), ex);
                ProjectData.ClearProjectError();
            }
        }

        public ICommand EditQcCommand => _editQcCommand;

        public ICommand DeleteQcCommand => _deleteQcCommand;

        private void EditQcExecute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel), nameof(EditQcExecute)));
            try
            {
                // Relies on the can-execute guard of exactly one target; if invoked with none,
                // First throws and the catch below reports it.
                RunOptSetDialog(BuildEditRequest(GetTargetItems().First()));
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing QC option set");
                Logger.LogError(nameof(EditQcExecute), ex);
                ProjectData.ClearProjectError();
            }
        }

        private void DeleteQcExecute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel), nameof(DeleteQcExecute)));
            if (dataService == null)
                return;

            var targetItems = GetTargetItems();
            // The count shown is the number of targets: the checked rows if any, otherwise the
            // highlighted row.
            if (!messageBoxService.ShowConfirmation(
                    string.Format("Delete {0} QC option set(s)?", targetItems.Count),
                    "Confirm Delete", "Delete"))
                return;

            // Each delete is exception-isolated so one failing item doesn't abort the batch.
            var failed = new List<QcOptionSetItem>();
            foreach (var item in targetItems)
            {
                try
                {
                    // A false return and a thrown exception both count as failures; successful
                    // deletes are kept when others fail.
                    if (!dataService.Delete(item))
                        failed.Add(item);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Logger.LogError(nameof(DeleteQcExecute), ex);
                    failed.Add(item);
                    ProjectData.ClearProjectError();
                }
            }

            if (failed.Any())
                ShowWarning(string.Format("Failed to delete {0} item(s).", failed.Count), "Delete Error");

            // Reloads whether or not anything failed, so removed rows disappear and rows that
            // failed to delete remain.
            LoadQcItems();
        }

        #endregion

        #region Check All / Uncheck All Commands

        public ICommand CheckAllQcCommand => _checkAllQcCommand;

        public ICommand UncheckAllQcCommand => _uncheckAllQcCommand;

        private void CheckAllQcExecute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel), nameof(CheckAllQcExecute)));
            // Each assignment fires the IsSelected callback, so HasSelectedItems is recomputed
            // once per item; with 50 rows that is 50 scans.
            foreach (var item in QcOptionSetItems)
                item.IsSelected = true;
        }

        private void UncheckAllQcExecute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(QcOptionSetsViewModel), nameof(UncheckAllQcExecute)));
            foreach (var item in QcOptionSetItems)
                item.IsSelected = false;
        }

        #endregion

        #region Constructor

        public QcOptionSetsViewModel(IMessageBoxService msgBoxService = null)
        {
            // Injectable so the confirmations and warnings can be replaced, e.g. in tests; null
            // falls back to MessageBoxService.
            messageBoxService = msgBoxService ?? new MessageBoxService();

            QcOptionSetItems = new ObservableCollection<QcOptionSetItem>();
            // Subscribed right after the collection is created and before any item is added, so
            // every later item gets the selection callback attached.
            QcOptionSetItems.CollectionChanged += OnItemsCollectionChanged;

            IsAnalyzing = false;
            HasQcData = false;
            AnalyzeProgress = 0;
            ReAnalysisNote = string.Empty;
            HasSelectedItems = false;

            _analyzeHandler = new QcAnalyzeHandler();
            _analyzeHandler.ViewModel = this;
            _analyzeEvent = ExternalEvent.Create(_analyzeHandler);

            _analyzeQcCommand = new RelayCommand(x => AnalyzeQcExecute(), o => !IsAnalyzing);

            // Mark and Delete enable on the cached HasSelectedItems flag or a highlighted row,
            // without building the target list.
            _markVerifiedCommand = new RelayCommand(
                x => MarkVerifiedExecute(),
                o => (HasSelectedItems || HighlightedItem != null) && !IsAnalyzing);

            _markRecheckRequiredCommand = new RelayCommand(
                x => MarkRecheckRequiredExecute(),
                o => (HasSelectedItems || HighlightedItem != null) && !IsAnalyzing);

            _addQcCommand = new RelayCommand(x => AddQcExecute(), o => !IsAnalyzing);

            // Copy and Edit build the target list on every can-execute query and enable only for
            // exactly one target: one checked row, or a highlighted row with nothing checked.
            _copyQcCommand = new RelayCommand(x => CopyQcExecute(), o => GetTargetItems().Count == 1 && !IsAnalyzing);
            _editQcCommand = new RelayCommand(x => EditQcExecute(), o => GetTargetItems().Count == 1 && !IsAnalyzing);

            _deleteQcCommand = new RelayCommand(x => DeleteQcExecute(),
                o => (HasSelectedItems || HighlightedItem != null) && !IsAnalyzing);

            // Always enabled, including during analysis.
            _checkAllQcCommand = new RelayCommand(x => CheckAllQcExecute(), o => true);
            _uncheckAllQcCommand = new RelayCommand(x => UncheckAllQcExecute(), o => true);
        }

        #endregion

        #region Collection Change Tracking

        /// <summary>
        /// Attaches the IsSelected callback to items reported as added, detaches it from items
        /// reported as removed, then refreshes HasSelectedItems for the new contents.
        /// </summary>
        private void OnItemsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
                foreach (QcOptionSetItem item in e.NewItems)
                    _isSelectedDescriptor.AddValueChanged(item, OnItemSelectionChanged);

            if (e.OldItems != null)
                foreach (QcOptionSetItem item in e.OldItems)
                    _isSelectedDescriptor.RemoveValueChanged(item, OnItemSelectionChanged);

            UpdateHasSelectedItems();
        }

        private void OnItemSelectionChanged(object sender, EventArgs e)
        {
            UpdateHasSelectedItems();
        }

        private void UpdateHasSelectedItems()
        {
            // True when any row is checked; the null check covers a call before the collection is
            // assigned.
            HasSelectedItems = QcOptionSetItems != null && QcOptionSetItems.Any(x => x.IsSelected);
        }

        #endregion
    }
}
