/*
 * Keeps a WPF list of QC option-set items for one specification file and drives review work on it
 * from bound commands. Setting LspecFile creates an XML-backed data service and loads its items;
 * add, copy, edit, delete and the two status commands write through that service, and all but the
 * status commands reload the list afterwards. Analysis runs through a Revit ExternalEvent whose
 * handler is given this view model, so the analyze command only resets state and raises the event.
 * Commands act on the checked items or, when none are checked, on the highlighted item, and a
 * per-item IsSelected listener keeps HasSelectedItems current for their CanExecute checks.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.QcOptionSets.Services;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.QcOptionSets.ViewModels;

/// <summary>
/// As a DependencyObject, its properties are dependency properties that notify bindings directly,
/// and its instances belong to the thread that created them.
/// </summary>
public class QcOptionSetsViewModel : DependencyObject
{
    #region Fields

    /// <summary>
    /// Backing path for LspecFile; ClearState writes it directly so the next non-empty path always
    /// counts as a change.
    /// </summary>
    private string _lspecFile;

    #endregion

    /// <summary>
    /// Falls back to MessageBoxService when the constructor is given none; every confirmation and
    /// warning in this class goes through it.
    /// </summary>
    internal readonly IMessageBoxService messageBoxService;
    /// <summary>
    /// Null until a non-empty LspecFile is set and again after ClearState; LoadQcItems,
    /// RunOptSetDialog and the status and delete commands return early while it is null.
    /// </summary>
    private IQcOptionSetDataService _dataService;
    /// <summary>
    /// Created once in the constructor and given a back-reference to this view model before the
    /// ExternalEvent is built from it.
    /// </summary>
    private QcAnalyzeHandler _analyzeHandler;
    private ExternalEvent _analyzeEvent;

    #region Dependency Properties

    /// <summary>
    /// Registered without metadata, so the value stays null until the constructor assigns the
    /// collection that carries the CollectionChanged hook.
    /// </summary>
    public static readonly DependencyProperty QcOptionSetItemsProperty =
        DependencyProperty.Register(nameof(QcOptionSetItems), typeof(ObservableCollection<QcOptionSetItem>),
            typeof(QcOptionSetsViewModel));

    public ObservableCollection<QcOptionSetItem> QcOptionSetItems
    {
        get => (ObservableCollection<QcOptionSetItem>)GetValue(QcOptionSetItemsProperty);
        set => SetValue(QcOptionSetItemsProperty, value);
    }

    public static readonly DependencyProperty IsAnalyzingProperty =
        DependencyProperty.Register(nameof(IsAnalyzing), typeof(bool), typeof(QcOptionSetsViewModel));

    public bool IsAnalyzing
    {
        // The bool is registered without a default, so an unset value reads as false.
        get => Conversions.ToBoolean(GetValue(IsAnalyzingProperty));
        set => SetValue(IsAnalyzingProperty, value);
    }

    public static readonly DependencyProperty HasQcDataProperty =
        DependencyProperty.Register(nameof(HasQcData), typeof(bool), typeof(QcOptionSetsViewModel));

    public bool HasQcData
    {
        get => Conversions.ToBoolean(GetValue(HasQcDataProperty));
        set => SetValue(HasQcDataProperty, value);
    }

    public static readonly DependencyProperty AnalyzeProgressProperty =
        DependencyProperty.Register(nameof(AnalyzeProgress), typeof(int), typeof(QcOptionSetsViewModel));

    public int AnalyzeProgress
    {
        get => Conversions.ToInteger(GetValue(AnalyzeProgressProperty));
        set => SetValue(AnalyzeProgressProperty, value);
    }

    public static readonly DependencyProperty ReAnalysisNoteProperty =
        DependencyProperty.Register(nameof(ReAnalysisNote), typeof(string), typeof(QcOptionSetsViewModel));

    public string ReAnalysisNote
    {
        get => Conversions.ToString(GetValue(ReAnalysisNoteProperty));
        set => SetValue(ReAnalysisNoteProperty, value);
    }

    public static readonly DependencyProperty HasSelectedItemsProperty =
        DependencyProperty.Register(nameof(HasSelectedItems), typeof(bool), typeof(QcOptionSetsViewModel));

    /// <summary>
    /// Derived value, recomputed by UpdateHasSelectedItems; the verify, recheck and delete commands
    /// use it in CanExecute.
    /// </summary>
    public bool HasSelectedItems
    {
        get => Conversions.ToBoolean(GetValue(HasSelectedItemsProperty));
        set => SetValue(HasSelectedItemsProperty, value);
    }

    public static readonly DependencyProperty HighlightedItemProperty =
        DependencyProperty.Register(nameof(HighlightedItem), typeof(QcOptionSetItem), typeof(QcOptionSetsViewModel));

    /// <summary>
    /// Fallback target when nothing is checked; LoadQcItems restores it by code after each reload.
    /// </summary>
    public QcOptionSetItem HighlightedItem
    {
        get => (QcOptionSetItem)GetValue(HighlightedItemProperty);
        set => SetValue(HighlightedItemProperty, value);
    }

    /// <summary>
    /// A path equal to the current one ignoring case does nothing, so "C:\a.xml" followed by
    /// "c:\A.XML" does not reload; a null or empty path is stored but keeps the existing service
    /// and items.
    /// </summary>
    internal string LspecFile
    {
        get => _lspecFile;
        set
        {
            if (string.Equals(_lspecFile, value, StringComparison.OrdinalIgnoreCase))
                return;

            _lspecFile = value;
            if (!string.IsNullOrEmpty(value))
            {
                // A new service is built for each distinct file, then the list is reloaded from
                // it.
                _dataService = new GarbeRenXmlQcOptionSetDataService(value);
                LoadQcItems();
            }
        }
    }

    /// <summary>
    ///     Load persisted QC items from XML storage into the UI collection.
    ///     Sets HasQcData based on whether stored data exists.
    /// </summary>
    internal void LoadQcItems()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(LoadQcItems)}");

        if (dataService == null) return;

        string previousHighlightedCode = HighlightedItem?.Code;
        List<QcOptionSetItem> fetchedItems = dataService.GetAll();
        QcDisplayState displayState = ResolveDisplayState(fetchedItems, previousHighlightedCode);

        // Populate the observable collection (for heading/state tracking)
        QcOptionSetItems.Clear();
        // Cleared before repopulating so the highlight never points at an item that has left the
        // collection.
        HighlightedItem = null;
        ReAnalysisNote = string.Empty;

        foreach (QcOptionSetItem item in displayState.Items)
            QcOptionSetItems.Add(item);

        HasQcData = displayState.HasQcData;
        // Assigned after the items are added, so the restored highlight is one of the displayed
        // items.
        HighlightedItem = displayState.HighlightedItem;
    }

    /// <summary>
    /// Resets all QC state. Called by parent VM before switching files.
    /// </summary>
    internal void ClearState()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(ClearState)}");

        // Empty rather than null; any later non-empty path differs from it and triggers a load,
        // even the same file as before.
        _lspecFile = "";
        _dataService = null;

        QcOptionSetItems.Clear();
        HasQcData = false;
        HighlightedItem = null;
        ReAnalysisNote = string.Empty;
    }

    /// <summary>
    /// Static and free of view state: a null list becomes empty, HasQcData is true only for a
    /// non-empty list, and the highlight is the first item whose code matches ignoring case.
    /// Example: previous code "ab" with items "AB" and "CD" highlights "AB"; a null or empty
    /// previous code highlights nothing.
    /// </summary>
    internal static QcDisplayState ResolveDisplayState(
        List<QcOptionSetItem> fetchedItems,
        string previousHighlightedCode)
    {
        var displayState = new QcDisplayState
        {
            Items = fetchedItems ?? new List<QcOptionSetItem>()
        };
        displayState.HasQcData = displayState.Items.Count > 0;
        displayState.HighlightedItem = null;

        if (!string.IsNullOrEmpty(previousHighlightedCode))
        {
            displayState.HighlightedItem = displayState.Items.FirstOrDefault(x =>
                string.Equals(x.Code, previousHighlightedCode, StringComparison.OrdinalIgnoreCase));
        }

        return displayState;
    }

    /// <summary>
    /// Result carrier for ResolveDisplayState, applied to the bound properties by LoadQcItems.
    /// </summary>
    internal class QcDisplayState
    {
        public List<QcOptionSetItem> Items { get; set; }

        public QcOptionSetItem HighlightedItem { get; set; }

        public bool HasQcData { get; set; }
    }

    #endregion

    #region Commands

    /// <summary>
    ///     Exposed data service for parent orchestration (e.g., orphan cleanup during dialog save).
    ///     Read-only reference — parent should not call Delete/Add directly; use sub-VM APIs instead.
    /// </summary>
    internal IQcOptionSetDataService dataService => _dataService;

    #region QC Analyze Command

    public ICommand AnalyzeQcCommand => _analyzeQcCommand;
    private ICommand _analyzeQcCommand;

    private void AnalyzeQcExecute()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(AnalyzeQcExecute)}");

        // Returns on re-entry even though CanExecute already disables the command while analyzing.
        if (IsAnalyzing) return;

        // Asks for confirmation only when items are loaded; an empty list is analyzed straight
        // away.
        if (HasQcData)
        {
            bool confirmed = messageBoxService.ShowConfirmation(
                "Are you sure you want to re-analyze?",
                "Confirm Re-Analyze",
                "Yes, Re-Analyze");

            if (!confirmed) return;
        }

        // The list and flags are reset before raising, because ExternalEvent.Raise only queues the
        // request and returns before the handler runs.
        QcOptionSetItems.Clear();
        HasQcData = false;
        IsAnalyzing = true;
        AnalyzeProgress = 0;
        ReAnalysisNote = string.Empty;

        _analyzeEvent.Raise();
    }

    #endregion

    #region Status Commands

    internal static void ApplyStatusChange(
        QcOptionSetItem item,
        QcReviewStatus status,
        string reviewedBy,
        DateTime reviewedDate)
    {
        item.Status = status;
        item.ReviewedBy = reviewedBy;
        item.ReviewedDate = reviewedDate;
    }

    /// <summary>
    /// For each item, applies the new values and calls save; on success the item is unchecked, on
    /// failure its previous status, reviewer and date are restored and it is returned. Example:
    /// three items where the second save returns false leaves items 1 and 3 updated and unchecked,
    /// item 2 unchanged and still checked, and a one-item result. An exception from save stops the
    /// loop with that item holding the new values.
    /// </summary>
    internal static List<QcOptionSetItem> ApplyStatusToItems(
        IEnumerable<QcOptionSetItem> items,
        QcReviewStatus status,
        string reviewedBy,
        DateTime reviewedDate,
        Func<QcOptionSetItem, bool> save)
    {
        var failedItems = new List<QcOptionSetItem>();
        foreach (QcOptionSetItem item in items)
        {
            QcReviewStatus originalStatus = item.Status;
            string originalReviewedBy = item.ReviewedBy;
            DateTime originalReviewedDate = item.ReviewedDate;

            ApplyStatusChange(item, status, reviewedBy, reviewedDate);
            if (save(item))
            {
                // Unchecking fires the IsSelected listener, so HasSelectedItems updates as items
                // succeed.
                item.IsSelected = false;
                continue;
            }

            ApplyStatusChange(item, originalStatus, originalReviewedBy, originalReviewedDate);
            failedItems.Add(item);
        }

        return failedItems;
    }

    public ICommand MarkVerifiedCommand => _markVerifiedCommand;
    public ICommand MarkRecheckRequiredCommand => _markRecheckRequiredCommand;
    private ICommand _markVerifiedCommand;
    private ICommand _markRecheckRequiredCommand;

    private void MarkVerifiedExecute()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(MarkVerifiedExecute)}");

        if (_dataService == null) return;

        List<QcOptionSetItem> targetItems = GetTargetItems();
        // Reviewer is the Windows user name and the date is local time; SaveStatus is passed as
        // the per-item save so failures roll back one item at a time.
        List<QcOptionSetItem> failedItems = ApplyStatusToItems(
            targetItems,
            QcReviewStatus.Verified,
            Environment.UserName,
            DateTime.Now,
            _dataService.SaveStatus);

        // No reload here, since successful items were already changed in place in the bound
        // collection.
        if (failedItems.Any())
            ShowWarning($"Failed to save verified status for {failedItems.Count} item(s).", "Save Error");
    }

    private void MarkRecheckRequiredExecute()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(MarkRecheckRequiredExecute)}");

        if (_dataService == null) return;

        List<QcOptionSetItem> targetItems = GetTargetItems();
        List<QcOptionSetItem> failedItems = ApplyStatusToItems(
            targetItems,
            QcReviewStatus.RecheckRequired,
            Environment.UserName,
            DateTime.Now,
            _dataService.SaveStatus);

        if (failedItems.Any())
            ShowWarning($"Failed to save recheck-required status for {failedItems.Count} item(s).", "Save Error");
    }

    #endregion

    #region CRUD Commands

    /// <summary>
    /// New items always start as not checked and not stale, stamped with the given reviewer and
    /// date.
    /// </summary>
    internal static void InitializeNewItemMetadata(QcOptionSetItem item, string reviewedBy, DateTime reviewedDate)
    {
        item.Status = QcReviewStatus.NotChecked;
        item.IsStale = false;
        item.ReviewedBy = reviewedBy;
        item.ReviewedDate = reviewedDate;
    }

    /// <summary>
    /// Only reviewer and date change; status and stale flag are left to the caller.
    /// </summary>
    internal static void UpdateEditMetadata(QcOptionSetItem item, string reviewedBy, DateTime reviewedDate)
    {
        item.ReviewedBy = reviewedBy;
        item.ReviewedDate = reviewedDate;
    }

    /// <summary>
    /// Copies code, name, description and ForMaterials into a new item; OptSels are not copied here
    /// but passed separately as SelectedOptSels.
    /// </summary>
    internal static QcOptionSetItem SeedCopyItem(QcOptionSetItem source)
    {
        return new QcOptionSetItem(source.Code, source.Name)
        {
            Description = source.Description,
            ForMaterials = source.ForMaterials
        };
    }

    /// <summary>
    /// Compares codes ignoring case and skips items whose code equals excludeCode. Example: items
    /// "A1" and "B2" with code "a1" give true, but false when excludeCode is "A1".
    /// </summary>
    internal static bool IsDuplicateCode(string code, IEnumerable<QcOptionSetItem> items, string excludeCode = null)
    {
        return items.Any(x =>
            string.Equals(x.Code, code, StringComparison.OrdinalIgnoreCase) &&
            !string.Equals(x.Code, excludeCode, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>
    /// Empty Original and seed with null SelectedOptSels, so the dialog loads every option group
    /// unfiltered and the save goes through Add.
    /// </summary>
    internal static QcOptSetDialogRequest BuildAddRequest()
    {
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
    /// Original is blank so the save goes through Add; with ExcludeCode null, the seeded source
    /// code is reported as a duplicate until it is changed.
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
    /// Original is the live item passed to Edit as the record to replace; excluding its own code
    /// lets an unchanged code pass the duplicate check.
    /// </summary>
    internal static QcOptSetDialogRequest BuildEditRequest(QcOptionSetItem source)
    {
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

    #endregion

    #region QC Item Commands

    public ICommand AddQcCommand => _addQcCommand;
    public ICommand CopyQcCommand => _copyQcCommand;

    /// <summary>
    ///     Target items for Copy/Edit/Delete/Verify/Recheck actions:
    ///     - If any items are Selected → returns selected items (operates on all of them)
    ///     - Else if HighlightedItem exists → returns [HighlightedItem] (highlight-only fallback)
    ///     - Else → returns empty list
    /// </summary>
    private List<QcOptionSetItem> GetTargetItems()
    {
        // Checked items take priority over the highlight, so a highlighted but unchecked item is
        // ignored while anything is checked.
        List<QcOptionSetItem> selected = QcOptionSetItems.Where(x => x.IsSelected).ToList();
        if (selected.Any()) return selected;

        if (HighlightedItem != null) return new List<QcOptionSetItem> { HighlightedItem };

        return new List<QcOptionSetItem>();
    }

    private void ShowWarning(string message, string caption)
    {
        messageBoxService.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Warning);
    }

    private void RunOptSetDialog(QcOptSetDialogRequest request)
    {
        // Returns before building the dialog when no file has been loaded.
        if (dataService == null) return;

        var dialog = new EditOptSet();
        dialog.lspecFile = LspecFile;
        dialog.OriginalOptSet = request.Original;
        dialog.tmpOptSet = request.Seed;
        dialog.IsRevitProject = true;

        if (request.SelectedOptSels != null)
        {
            // With a selection list, the groups are fetched for that list; otherwise the
            // one-argument call is used.
            dialog.OptGroups = GarbeRenXml.GetOptGroups(LspecFile, request.SelectedOptSels);
        }
        else
        {
            dialog.OptGroups = GarbeRenXml.GetOptGroups(LspecFile);
        }

        // Snapshot of existing codes for duplicate check (copy so user edits don't leak into the list)
        var existingCodes = QcOptionSetItems.ToList();
        // The check closes over the snapshot and the request's excluded code, not over the live
        // collection.
        dialog.DuplicateCodeCheck = tmpOptSet =>
            IsDuplicateCode(tmpOptSet.Code, existingCodes, request.ExcludeCode);

        if (dialog.ShowDialog() == true)
        {
            // The cast holds because the seed passed in as tmpOptSet is always a QcOptionSetItem.
            QcOptionSetItem editedItem = (QcOptionSetItem)dialog.tmpOptSet;

            bool saved;
            if (request.IsEdit)
            {
                UpdateEditMetadata(editedItem, Environment.UserName, DateTime.Now);
                // An edit keeps the original review status and stale flag; only reviewer and date
                // are refreshed.
                editedItem.Status = request.Original.Status;
                editedItem.IsStale = request.Original.IsStale;
                saved = dataService.Edit(request.Original, editedItem);
            }
            else
            {
                InitializeNewItemMetadata(editedItem, Environment.UserName, DateTime.Now);
                saved = dataService.Add(editedItem);
            }

            if (!saved) ShowWarning(request.FailureMessage, "Save Error");

            // Reloads after a failed save too, so the list shows what storage holds rather than
            // the dialog's values.
            LoadQcItems();
        }

        // Unbind to avoid intermittent invisible fields risk
        dialog.DataContext = null;
    }

    private void AddQcExecute()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(AddQcExecute)}");

        // Exceptions from the dialog or the save are logged and reported instead of reaching the
        // WPF command.
        try
        {
            RunOptSetDialog(BuildAddRequest());
        }
        catch (Exception ex)
        {
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("adding QC option set");
            Logger.LogError(nameof(AddQcExecute), ex);
        }
    }

    private void CopyQcExecute()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(CopyQcExecute)}");

        try
        {
            // CanExecute allows exactly one target, but FirstOrDefault with a null check still
            // covers an empty target list.
            QcOptionSetItem source = GetTargetItems().FirstOrDefault();
            if (source == null) return;
            RunOptSetDialog(BuildCopyRequest(source));
        }
        catch (Exception ex)
        {
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("copying QC option set");
            Logger.LogError(nameof(CopyQcExecute), ex);
        }
    }

    public ICommand EditQcCommand => _editQcCommand;
    public ICommand DeleteQcCommand => _deleteQcCommand;
    private ICommand _addQcCommand;
    private ICommand _copyQcCommand;
    private ICommand _editQcCommand;
    private ICommand _deleteQcCommand;

    private void EditQcExecute()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(EditQcExecute)}");

        try
        {
            // First throws on an empty target list; the catch below logs and reports it.
            QcOptionSetItem source = GetTargetItems().First();
            RunOptSetDialog(BuildEditRequest(source));
        }
        catch (Exception ex)
        {
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing QC option set");
            Logger.LogError(nameof(EditQcExecute), ex);
        }
    }

    private void DeleteQcExecute()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(DeleteQcExecute)}");

        if (_dataService == null) return;

        // The count in the prompt is the number of targets, checked or the single highlighted
        // item.
        var targetItems = GetTargetItems();
        var confirmed = messageBoxService.ShowConfirmation(
            $"Delete {targetItems.Count} QC option set(s)?",
            "Confirm Delete",
            "Delete");
        if (!confirmed) return; // user cancelled

        List<QcOptionSetItem> failedItems = new();
        foreach (QcOptionSetItem item in targetItems)
        {
            // Each delete is guarded on its own, so one failure or exception does not stop the
            // rest.
            try
            {
                if (!_dataService.Delete(item))
                    failedItems.Add(item);
            }
            catch (Exception ex)
            {
                Logger.LogError(nameof(DeleteQcExecute), ex);
                failedItems.Add(item);
            }
        }

        if (failedItems.Any())
            ShowWarning($"Failed to delete {failedItems.Count} item(s).", "Delete Error");

        // Reloads whatever happened, which also clears the highlight if its item was deleted.
        LoadQcItems();
    }

    #endregion

    #region Selection Commands

    public ICommand CheckAllQcCommand => _checkAllQcCommand;
    public ICommand UncheckAllQcCommand => _uncheckAllQcCommand;
    private ICommand _checkAllQcCommand;
    private ICommand _uncheckAllQcCommand;

    private void CheckAllQcExecute()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(CheckAllQcExecute)}");

        // Each assignment fires the IsSelected listener, so HasSelectedItems is recomputed per
        // item.
        foreach (QcOptionSetItem item in QcOptionSetItems)
            item.IsSelected = true;
    }

    private void UncheckAllQcExecute()
    {
        Logger.LogDebug($"{nameof(QcOptionSetsViewModel)}.{nameof(UncheckAllQcExecute)}");

        foreach (QcOptionSetItem item in QcOptionSetItems)
            item.IsSelected = false;
    }

    #endregion

    #endregion
    #region Constructor

    public QcOptionSetsViewModel(IMessageBoxService msgBoxService = null)
    {
        messageBoxService = msgBoxService ?? new MessageBoxService();

        // Create empty collection for QC items
        QcOptionSetItems = new ObservableCollection<QcOptionSetItem>();
        // Subscribed before any item is added, so every item loaded later gets the IsSelected
        // listener.
        QcOptionSetItems.CollectionChanged += OnItemsCollectionChanged;

        // Initialize QC state properties
        IsAnalyzing = false;
        HasQcData = false;
        AnalyzeProgress = 0;
        ReAnalysisNote = string.Empty;
        HasSelectedItems = false;

        _analyzeHandler = new QcAnalyzeHandler();
        _analyzeHandler.ViewModel = this;
        _analyzeEvent = ExternalEvent.Create(_analyzeHandler);
        _analyzeQcCommand =
            new RelayCommand(_ => AnalyzeQcExecute(), o => !IsAnalyzing);
        _markVerifiedCommand =
            new RelayCommand(_ => MarkVerifiedExecute(),
                o => (HasSelectedItems || HighlightedItem != null) && !IsAnalyzing);
        _markRecheckRequiredCommand =
            new RelayCommand(_ => MarkRecheckRequiredExecute(),
                o => (HasSelectedItems || HighlightedItem != null) && !IsAnalyzing);
        _addQcCommand = new RelayCommand(_ => AddQcExecute(), o => !IsAnalyzing);
        // Copy and edit need exactly one target; GetTargetItems rescans the collection on each
        // CanExecute query.
        _copyQcCommand = new RelayCommand(_ => CopyQcExecute(), o => GetTargetItems().Count == 1 && !IsAnalyzing);
        _editQcCommand = new RelayCommand(_ => EditQcExecute(), o => GetTargetItems().Count == 1 && !IsAnalyzing);
        _deleteQcCommand = new RelayCommand(_ => DeleteQcExecute(),
            o => (HasSelectedItems || HighlightedItem != null) && !IsAnalyzing);
        _checkAllQcCommand = new RelayCommand(_ => CheckAllQcExecute(), o => true);
        _uncheckAllQcCommand = new RelayCommand(_ => UncheckAllQcExecute(), o => true);
    }

    #endregion

    #region Collection Change Tracking

    /// <summary>
    /// One static descriptor for OptSet.IsSelected, shared by all instances; listeners are attached
    /// per item with this view model's handler.
    /// </summary>
    private static readonly DependencyPropertyDescriptor _isSelectedDescriptor =
        DependencyPropertyDescriptor.FromProperty(OptSet.IsSelectedProperty, typeof(OptSet));

    /// <summary>
    /// Added items gain the listener and removed items lose it, then the flag is recomputed for the
    /// new contents.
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
        // True when at least one item is checked; the highlight does not count here.
        HasSelectedItems = QcOptionSetItems != null && QcOptionSetItems.Any(x => x.IsSelected);
    }

    #endregion
}
