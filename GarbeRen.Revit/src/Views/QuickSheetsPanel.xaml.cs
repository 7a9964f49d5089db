/*
 * Hosts a WPF page as a Revit dockable pane that shows sheets in a tree and hands each Revit
 * action to an external event. Each such action stores this panel and a request kind on the shared
 * handler, then raises the event, so the work runs later when Revit calls the handler. Changing
 * DocPath starts a full refresh the same way, after setting WaitingForRevit to true. Expand and
 * collapse only change flags on the in-memory group, subsort and sheet models and never call
 * Revit. m_Handler and m_ExEvent must be assigned before DocPath is set or any command runs.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

public partial class QuickSheetsPanel : Page, IDockablePaneProvider
{
    #region Fields & Properties

    /// <summary>
    /// Nothing in this class creates the handler or the event. Every request writes to the handler
    /// and raises the event, so both must be set from outside first.
    /// </summary>
    public QuickSheetsHandler m_Handler;
    public ExternalEvent m_ExEvent;
    /// <summary>
    /// The getter below reads this value through Convert.ToBoolean, which turns a null stored value
    /// into false.
    /// </summary>
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register(nameof(WaitingForRevit), typeof(Boolean), typeof(QuickSheetsPanel));
    public static readonly DependencyProperty lspecFileProperty = DependencyProperty.Register(nameof(lspecFile), typeof(String), typeof(QuickSheetsPanel));
    /// <summary>
    /// DocPath is the only property with a change callback. WPF calls it only when the value
    /// actually changes, so assigning the same path again does not trigger a second refresh.
    /// </summary>
    public static readonly DependencyProperty DocPathProperty = DependencyProperty.Register(nameof(DocPath), typeof(String), typeof(QuickSheetsPanel), new FrameworkPropertyMetadata(new PropertyChangedCallback(OnDocPathChanged)));
    public static readonly DependencyProperty OptSetsProperty = DependencyProperty.Register(nameof(OptSets), typeof(ObservableCollection<OptSet>), typeof(QuickSheetsPanel));
    public static readonly DependencyProperty MasterSetSheetsProperty = DependencyProperty.Register(nameof(MasterSetSheets), typeof(ObservableCollection<ViewSheetModel>), typeof(QuickSheetsPanel));
    public static readonly DependencyProperty SheetGroupsProperty = DependencyProperty.Register(nameof(SheetGroups), typeof(ObservableCollection<SheetSortGroup>), typeof(QuickSheetsPanel));

    public bool WaitingForRevit
    {
        get => Convert.ToBoolean(GetValue(WaitingForRevitProperty));
        set => SetValue(WaitingForRevitProperty, value);
    }

    public string lspecFile
    {
        // A null stored value comes back as an empty string, so callers never get null.
        get => GetValue(lspecFileProperty)?.ToString() ?? string.Empty;
        set => SetValue(lspecFileProperty, value);
    }

    public string DocPath
    {
        get => GetValue(DocPathProperty)?.ToString() ?? string.Empty;
        set => SetValue(DocPathProperty, value);
    }

    public ObservableCollection<OptSet> OptSets
    {
        get => (ObservableCollection<OptSet>)GetValue(OptSetsProperty);
        set => SetValue(OptSetsProperty, value);
    }

    public ObservableCollection<ViewSheetModel> MasterSetSheets
    {
        get => (ObservableCollection<ViewSheetModel>)GetValue(MasterSetSheetsProperty);
        set => SetValue(MasterSetSheetsProperty, value);
    }

    public ObservableCollection<SheetSortGroup> SheetGroups
    {
        get => (ObservableCollection<SheetSortGroup>)GetValue(SheetGroupsProperty);
        set => SetValue(SheetGroupsProperty, value);
    }

    /// <summary>
    /// The collections are created here, not as metadata defaults, so each panel gets its own
    /// instances. DataContext is set to the page itself, so XAML bindings resolve against these
    /// dependency properties.
    /// </summary>
    public QuickSheetsPanel()
    {
        InitializeComponent();
        OptSets = new ObservableCollection<OptSet>();
        MasterSetSheets = new ObservableCollection<ViewSheetModel>();
        SheetGroups = new ObservableCollection<SheetSortGroup>();
        DataContext = this;
    }

    #endregion

    #region Dockable Pane

    /// <summary>
    /// Revit calls this when the pane is registered. It hands over this page as the pane content
    /// and docks it on the left at first.
    /// </summary>
    public void SetupDockablePane(DockablePaneProviderData data)
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(SetupDockablePane)}");
        data.FrameworkElement = this;
        data.InitialState = new DockablePaneState();
        data.InitialState.DockPosition = DockPosition.Left;
    }

    #endregion

    #region Events Handlers

    private static void OnDocPathChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        // The cast holds because the property is registered with this class as its owner.
        var panel = (QuickSheetsPanel)d;
        panel.RefreshAll();
    }

    /// <summary>
    /// The panel and the request kind must be written before Raise. Raise only queues the event,
    /// and the handler reads both fields when Revit runs it. Nothing in this class sets
    /// WaitingForRevit back to false.
    /// </summary>
    public void RefreshAll()
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(RefreshAll)}");
        WaitingForRevit = true;
        m_Handler.vQuickSheets = this;
        m_Handler.request = QuickSheetsRequest.RefreshAll;
        m_ExEvent.Raise();
    }

    private void tvSheets_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(tvSheets_MouseDoubleClick)}");
        var selectedItem = ((TreeView)sender).SelectedItem;
        // Double-clicking a group or subsort node does nothing. Only a sheet node sends an open
        // request.
        if (selectedItem is ViewSheetModel) OpenSheet();
    }

    /// <summary>
    /// Unlike the other requests, this one catches any exception and logs it as a warning, so a
    /// failed raise never reaches the double-click or command caller.
    /// </summary>
    private void OpenSheet()
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(OpenSheet)}");
        try
        {
            m_Handler.vQuickSheets = this;
            m_Handler.request = QuickSheetsRequest.OpenSheet;
            m_ExEvent.Raise();
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
    }

    #endregion

    #region Commands

    /// <summary>
    /// Each read of this property builds a new RelayCommand. The enable check runs against the
    /// tree's current selection each time it is queried.
    /// </summary>
    public ICommand OpenSheetCommand => new RelayCommand(OpenSheetCommand_Execute, OpenSheetCommand_CanExecute);

    private bool OpenSheetCommand_CanExecute(object obj)
    {
        // The command is enabled only when the selected tree item is a sheet. Clone, edit and
        // delete use the same check.
        return tvSheets.SelectedItem is ViewSheetModel;
    }

    private void OpenSheetCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(OpenSheetCommand_Execute)}");
        OpenSheet();
    }

    public ICommand RefreshSheetsCommand => new RelayCommand(RefreshSheetsCommand_Execute, RefreshSheetsCommand_CanExecute);

    private bool RefreshSheetsCommand_CanExecute(object obj)
    {
        return true;
    }

    private void RefreshSheetsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(RefreshSheetsCommand_Execute)}");
        RefreshAll();
    }

    public ICommand CloneSheetCommand => new RelayCommand(CloneSheetCommand_Execute, CloneSheetCommand_CanExecute);

    private bool CloneSheetCommand_CanExecute(object obj)
    {
        return tvSheets.SelectedItem is ViewSheetModel;
    }

    private void CloneSheetCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(CloneSheetCommand_Execute)}");
        m_Handler.vQuickSheets = this;
        m_Handler.request = QuickSheetsRequest.CloneSheet;
        m_ExEvent.Raise();
    }

    public ICommand EditSheetCommand => new RelayCommand(EditSheetCommand_Execute, EditSheetCommand_CanExecute);

    private bool EditSheetCommand_CanExecute(object obj)
    {
        return tvSheets.SelectedItem is ViewSheetModel;
    }

    private void EditSheetCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(EditSheetCommand_Execute)}");
        m_Handler.vQuickSheets = this;
        m_Handler.request = QuickSheetsRequest.EditSheet;
        m_ExEvent.Raise();
    }

    public ICommand DeleteSheetCommand => new RelayCommand(DeleteSheetCommand_Execute, DeleteSheetCommand_CanExecute);

    private bool DeleteSheetCommand_CanExecute(object obj)
    {
        return tvSheets.SelectedItem is ViewSheetModel;
    }

    private void DeleteSheetCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(DeleteSheetCommand_Execute)}");
        m_Handler.vQuickSheets = this;
        m_Handler.request = QuickSheetsRequest.DeleteSheet;
        m_ExEvent.Raise();
    }

    public ICommand InsertViewsCommand => new RelayCommand(InsertViewsCommand_Execute, InsertViewsCommand_CanExecute);

    /// <summary>
    /// Insert and purge do not depend on the tree selection, so they are always enabled.
    /// </summary>
    private bool InsertViewsCommand_CanExecute(object obj)
    {
        return true;
    }

    private void InsertViewsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(InsertViewsCommand_Execute)}");
        m_Handler.vQuickSheets = this;
        m_Handler.request = QuickSheetsRequest.InsertView;
        m_ExEvent.Raise();
    }

    public ICommand PurgeViewsCommand => new RelayCommand(PurgeViewsCommand_Execute, PurgeViewsCommand_CanExecute);

    private bool PurgeViewsCommand_CanExecute(object obj)
    {
        return true;
    }

    private void PurgeViewsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(PurgeViewsCommand_Execute)}");
        m_Handler.vQuickSheets = this;
        m_Handler.request = QuickSheetsRequest.PurgeViews;
        m_ExEvent.Raise();
    }

    /// <summary>
    /// Both lambdas ignore the command parameter.
    /// </summary>
    public ICommand ExpandAllSheetsCommand => new RelayCommand(_ => ExpandAllSheetsCommand_Execute(), _ => ExpandAllSheetsCommand_CanExecute());

    private bool ExpandAllSheetsCommand_CanExecute()
    {
        return true;
    }

    private void ExpandAllSheetsCommand_Execute()
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(ExpandAllSheetsCommand_Execute)}");
        // The loop walks all three levels: groups, their subsorts, and each subsort's sheets. For
        // example, one group with two subsorts of three sheets each sets 1 + 2 + 6 = 9 flags.
        foreach (var group in SheetGroups)
        {
            group.IsExpanded = true;
            foreach (var subsort in group.SheetSubsorts)
            {
                subsort.IsExpanded = true;
                foreach (var sheet in subsort.Sheets)
                    sheet.IsExpanded = true;
            }
        }
    }

    public ICommand CollapseAllSheetsCommand => new RelayCommand(_ => CollapseAllSheetsCommand_Execute(), _ => CollapseAllSheetsCommand_CanExecute());

    private bool CollapseAllSheetsCommand_CanExecute()
    {
        return true;
    }

    private void CollapseAllSheetsCommand_Execute()
    {
        Logger.LogDebug($"{nameof(QuickSheetsPanel)}.{nameof(CollapseAllSheetsCommand_Execute)}");
        // This mirrors the expand loop and clears the flag at all three levels, sheet nodes
        // included.
        foreach (var group in SheetGroups)
        {
            group.IsExpanded = false;
            foreach (var subsort in group.SheetSubsorts)
            {
                subsort.IsExpanded = false;
                foreach (var sheet in subsort.Sheets)
                    sheet.IsExpanded = false;
            }
        }
    }

    #endregion
}
