/*
 * Two WPF windows whose XAML binds to their own dependency properties, since each constructor sets
 * DataContext to the window itself. SolveBuilding keeps a BuildingModel and adds or removes its
 * units through commands. SolveHistory never calls Revit directly: each action sets
 * WaitingForRevit, writes itself and a SolveHistoryRequest value onto the shared m_Handler, then
 * raises m_ExEvent, so Revit runs the handler later in its API context. Whoever creates a
 * SolveHistory must assign m_Handler and m_ExEvent before any action runs, because the constructor
 * leaves both null. Tree selection drives SelSolveLog, and grid multi-selection fills
 * SelSolveLogs, which in turn enables purging.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ExtensionMethods.String;
using GarbeRen.Common;
using GarbeRen.Common.Utilities;
using GarbeRen.DataIsolation.Abstractions.Services;
using GarbeRen.PostHog.Abstractions;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Utilities;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views;

public partial class SolveBuilding : Window
{
    /// <summary>
    /// Registered as a dependency property so bindings are notified when the whole BuildingModel is
    /// replaced, not only when its contents change.
    /// </summary>
    public static readonly DependencyProperty BuildingProperty = DependencyProperty.Register(nameof(Building), typeof(BuildingModel), typeof(SolveBuilding));

    public BuildingModel Building
    {
        get
        {
            return (BuildingModel)GetValue(BuildingProperty);
        }
        set
        {
            this.SetValue(BuildingProperty, value);
        }
    }

    private void BuildingFile_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(SolveBuilding)}.{nameof(BuildingFile_Click)}");
        throw new NotSupportedException();
    }

    /// <summary>
    /// Expression-bodied, so each read of the property builds a new RelayCommand; canExecute always
    /// returns true, so adding is never disabled.
    /// </summary>
    public ICommand AddUnitCommand => new RelayCommand(action: _ =>
    {
        AddUnitCommand_Execute();
    }, canExecute: AddUnitCommand_CanExecute);

    private bool AddUnitCommand_CanExecute(object obj)
    {
        return true;
    }

    private void AddUnitCommand_Execute()
    {
        Logger.LogDebug($"{nameof(SolveBuilding)}.{nameof(AddUnitCommand_Execute)}");
        // The new unit is appended and then made SelUnit, so a control bound to SelUnit moves to
        // the unit just added.
        var buildingUnit = new BuildingUnit();
        Building.Units.Add(buildingUnit);
        Building.SelUnit = buildingUnit;
    }

    /// <summary>
    /// The command parameter is cast to BuildingUnit; a null parameter passes the cast as null,
    /// while a parameter of another type throws InvalidCastException.
    /// </summary>
    public ICommand DelUnitCommand => new RelayCommand(action: a0 =>
    {
        DelUnitCommand_Execute((BuildingUnit)a0);
    }, canExecute: DelUnitCommand_CanExecute);

    private bool DelUnitCommand_CanExecute(object obj)
    {
        // Deletion is enabled only while at least one unit exists; with an empty Units collection
        // this returns false.
        if (Building.Units.Count > 0)
        {
            return true;
        }

        return false;
    }

    private void DelUnitCommand_Execute(BuildingUnit bu)
    {
        Logger.LogDebug($"{nameof(SolveBuilding)}.{nameof(DelUnitCommand_Execute)}");
        // If bu is not in Units, Remove returns false and the collection is left unchanged.
        Building.Units.Remove(bu);
    }

    public SolveBuilding()
    {
        InitializeComponent();

        // Building is created before DataContext is set, so bindings resolve against a non-null
        // model from their first evaluation.
        Building = new BuildingModel();
        DataContext = this;
    }
}

public partial class SolveHistory : Window
{
    /// <summary>
    /// Shared request slot: every action writes vSolveHistory and request here just before raising
    /// m_ExEvent, so the last write before Revit runs the handler is the one it sees.
    /// </summary>
    public SolveHistoryHandler m_Handler;

    public ExternalEvent m_ExEvent;

    /// <summary>
    /// Set to true before every raise; this class never sets it back to false.
    /// </summary>
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register(nameof(WaitingForRevit), typeof(bool), typeof(SolveHistory));

    public static readonly DependencyProperty SolveLogGroupsProperty = DependencyProperty.Register(nameof(SolveLogGroups), typeof(ObservableCollection<SolveLogGroup>), typeof(SolveHistory));

    public static readonly DependencyProperty SolveLogsProperty = DependencyProperty.Register(nameof(SolveLogs), typeof(ObservableCollection<SolveLog>), typeof(SolveHistory));

    public static readonly DependencyProperty SelSolveLogProperty = DependencyProperty.Register(nameof(SelSolveLog), typeof(SolveLog), typeof(SolveHistory));

    public static readonly DependencyProperty SelSolveLogsProperty = DependencyProperty.Register(nameof(SelSolveLogs), typeof(ObservableCollection<SolveLog>), typeof(SolveHistory));

    public static readonly DependencyProperty SelRevitFailureProperty = DependencyProperty.Register(nameof(SelRevitFailure), typeof(FailureMessageModel), typeof(SolveHistory));

    public bool WaitingForRevit
    {
        get
        {
            // GetValue returns a boxed object; Conversions.ToBoolean unboxes it, and an unset bool
            // property yields its default of false.
            return Conversions.ToBoolean(GetValue(WaitingForRevitProperty));
        }
        set
        {
            this.SetValue(WaitingForRevitProperty, value);
        }
    }

    public ObservableCollection<SolveLogGroup> SolveLogGroups
    {
        get
        {
            return (ObservableCollection<SolveLogGroup>)GetValue(SolveLogGroupsProperty);
        }
        set
        {
            this.SetValue(SolveLogGroupsProperty, value);
        }
    }

    public ObservableCollection<SolveLog> SolveLogs
    {
        get
        {
            return (ObservableCollection<SolveLog>)GetValue(SolveLogsProperty);
        }
        set
        {
            this.SetValue(SolveLogsProperty, value);
        }
    }

    public SolveLog SelSolveLog
    {
        get
        {
            return (SolveLog)GetValue(SelSolveLogProperty);
        }
        set
        {
            this.SetValue(SelSolveLogProperty, value);
        }
    }

    public ObservableCollection<SolveLog> SelSolveLogs
    {
        get
        {
            return (ObservableCollection<SolveLog>)GetValue(SelSolveLogsProperty);
        }
        set
        {
            this.SetValue(SelSolveLogsProperty, value);
        }
    }

    public FailureMessageModel SelRevitFailure
    {
        get
        {
            return (FailureMessageModel)GetValue(SelRevitFailureProperty);
        }
        set
        {
            this.SetValue(SelRevitFailureProperty, value);
        }
    }

    private void Refresh_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(Refresh_Click)}");
        RefreshAll();
    }

    public void RefreshAll()
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(RefreshAll)}");
        WaitingForRevit = true;
        // The window and the request kind must be stored before Raise, because Raise only queues
        // the event and the handler reads both fields when Revit later invokes it.
        m_Handler.vSolveHistory = this;
        m_Handler.request = SolveHistoryRequest.Refresh;
        m_ExEvent.Raise();
    }

    private void tvSolveLogGroups_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(tvSolveLogGroups_SelectedItemChanged)}");
        // Cleared first so that SelSolveLog stays null when no log in any group has IsSelected
        // set.
        SelSolveLog = null;
        // Walks the groups in order and stops at the first selected log, so with several flagged
        // logs the earliest in group order wins.
        foreach (var solveLogGroup in SolveLogGroups)
        {
            foreach (var solveLog in solveLogGroup.SolveLogs)
            {
                if (solveLog.IsSelected)
                {
                    if (!solveLog.Equals(SelSolveLog))
                    {
                        SelSolveLog = solveLog;
                    }

                    return;
                }
            }
        }
    }

    private void dgSolveLogs_SelectedCellsChanged(object sender, SelectedCellsChangedEventArgs e)
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(dgSolveLogs_SelectedCellsChanged)}");
        // A fresh collection replaces the old one on every change, so bindings on SelSolveLogs see
        // a new instance instead of in-place edits.
        SelSolveLogs = new ObservableCollection<SolveLog>();
        // foreach casts each selected row to SolveLog; a row of any other type would throw
        // InvalidCastException.
        foreach (SolveLog solveLog in dgSolveLogs.SelectedItems)
        {
            SelSolveLogs.Add(solveLog);
        }
    }

    public ICommand PurgeSolveLogsCommand => new RelayCommand(action: PurgeSolveLogsCommand_Execute, canExecute: PurgeSolveLogsCommand_CanExecute);

    private bool PurgeSolveLogsCommand_CanExecute(object obj)
    {
        // Enabled only when at least one log is selected; the constructor makes SelSolveLogs
        // non-null, so Count is safe before any selection.
        if (SelSolveLogs.Count > 0)
        {
            return true;
        }

        return false;
    }

    private void PurgeSolveLogsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(PurgeSolveLogsCommand_Execute)}");
        // The count comes from the grid's SelectedItems, so with three rows selected the prompt
        // reads "Purge (3) Solve Logs?"; any answer except Yes leaves everything untouched.
        if (MessageBox.Show($"Purge ({dgSolveLogs.SelectedItems.Count}) Solve Logs?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
        {
            WaitingForRevit = true;
            m_Handler.vSolveHistory = this;
            m_Handler.request = SolveHistoryRequest.PurgeSolveLogs;
            m_ExEvent.Raise();
        }
    }

    /// <summary>
    /// Both delegates cast the parameter to TextNote; a null parameter gives null, while any other
    /// type throws InvalidCastException before the handler is reached.
    /// </summary>
    public ICommand CopyFailingElementsCommand => new RelayCommand(action: a0 =>
    {
        CopyFailingElementsCommand_Execute((TextNote)a0);
    }, canExecute: a0 =>
    {
        return CopyFailingElementsCommand_CanExecute((TextNote)a0);
    });

    private bool CopyFailingElementsCommand_CanExecute(TextNote textNote)
    {
        // Enabled only when at least one row is selected in the failing-elements grid.
        if (dgFailingElements.SelectedItems.Count < 1)
        {
            return false;
        }

        return true;
    }

    public void CopyFailingElementsCommand_Execute(TextNote textNote)
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(CopyFailingElementsCommand_Execute)}");
        WaitingForRevit = true;
        m_Handler.vSolveHistory = this;
        // Only the request value separates the failing-element actions; Copy, Select and Show
        // share the same handler and event.
        m_Handler.request = SolveHistoryRequest.CopyFailingElements;
        m_ExEvent.Raise();
    }

    public ICommand SelectFailingElementsCommand => new RelayCommand(action: SelectFailingElementsCommand_Execute, canExecute: SelectFailingElementsCommand_CanExecute);

    /// <summary>
    /// Same rule as the copy action: at least one selected failing-element row.
    /// </summary>
    private bool SelectFailingElementsCommand_CanExecute(object obj)
    {
        if (dgFailingElements.SelectedItems.Count < 1)
        {
            return false;
        }

        return true;
    }

    private void SelectFailingElementsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(SelectFailingElementsCommand_Execute)}");
        WaitingForRevit = true;
        m_Handler.vSolveHistory = this;
        m_Handler.request = SolveHistoryRequest.SelectFailingElements;
        m_ExEvent.Raise();
    }

    public ICommand ShowFailingElementsCommand => new RelayCommand(action: ShowFailingElementsCommand_Execute, canExecute: ShowFailingElementsCommand_CanExecute);

    /// <summary>
    /// Uses the same selection check as the other failing-element commands, so all three enable and
    /// disable together.
    /// </summary>
    private bool ShowFailingElementsCommand_CanExecute(object obj)
    {
        if (dgFailingElements.SelectedItems.Count < 1)
        {
            return false;
        }

        return true;
    }

    private void ShowFailingElementsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(ShowFailingElementsCommand_Execute)}");
        WaitingForRevit = true;
        m_Handler.vSolveHistory = this;
        m_Handler.request = SolveHistoryRequest.ShowFailingElements;
        m_ExEvent.Raise();
    }

    /// <summary>
    /// Mirrors CopyFailingElementsCommand, but checks selection in dgAdditionalElements instead.
    /// </summary>
    public ICommand CopyAdditionalElementsCommand => new RelayCommand(action: a0 =>
    {
        CopyAdditionalElementsCommand_Execute((TextNote)a0);
    }, canExecute: a0 =>
    {
        return CopyAdditionalElementsCommand_CanExecute((TextNote)a0);
    });

    private bool CopyAdditionalElementsCommand_CanExecute(TextNote textNote)
    {
        // Enabled only when at least one row is selected in the additional-elements grid.
        if (dgAdditionalElements.SelectedItems.Count < 1)
        {
            return false;
        }

        return true;
    }

    public void CopyAdditionalElementsCommand_Execute(TextNote textNote)
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(CopyAdditionalElementsCommand_Execute)}");
        WaitingForRevit = true;
        m_Handler.vSolveHistory = this;
        // The request kind is all that separates this from the failing-element copy; both run
        // through the same handler and event.
        m_Handler.request = SolveHistoryRequest.CopyAdditionalElements;
        m_ExEvent.Raise();
    }

    public ICommand SelectAdditionalElementsCommand => new RelayCommand(action: SelectAdditionalElementsCommand_Execute, canExecute: SelectAdditionalElementsCommand_CanExecute);

    /// <summary>
    /// Same selection rule as the other additional-element commands.
    /// </summary>
    private bool SelectAdditionalElementsCommand_CanExecute(object obj)
    {
        if (dgAdditionalElements.SelectedItems.Count < 1)
        {
            return false;
        }

        return true;
    }

    private void SelectAdditionalElementsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(SelectAdditionalElementsCommand_Execute)}");
        WaitingForRevit = true;
        m_Handler.vSolveHistory = this;
        m_Handler.request = SolveHistoryRequest.SelectAdditionalElements;
        // Queues the select request; the handler receives this window through vSolveHistory and
        // reads the request.
        m_ExEvent.Raise();
    }

    public ICommand ShowAdditionalElementsCommand => new RelayCommand(action: ShowAdditionalElementsCommand_Execute, canExecute: ShowAdditionalElementsCommand_CanExecute);

    /// <summary>
    /// Uses the same selection check as the other additional-element commands, so all three enable
    /// together.
    /// </summary>
    private bool ShowAdditionalElementsCommand_CanExecute(object obj)
    {
        if (dgAdditionalElements.SelectedItems.Count < 1)
        {
            return false;
        }

        return true;
    }

    private void ShowAdditionalElementsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SolveHistory)}.{nameof(ShowAdditionalElementsCommand_Execute)}");
        WaitingForRevit = true;
        m_Handler.vSolveHistory = this;
        m_Handler.request = SolveHistoryRequest.ShowAdditionalElements;
        m_ExEvent.Raise();
    }

    public SolveHistory()
    {
        InitializeComponent();

        // All three collections are created before DataContext is set, so the tree handler and
        // PurgeSolveLogsCommand_CanExecute can enumerate them without null checks; m_Handler and
        // m_ExEvent are not created here.
        SolveLogGroups = new ObservableCollection<SolveLogGroup>();
        SolveLogs = new ObservableCollection<SolveLog>();
        SelSolveLogs = new ObservableCollection<SolveLog>();
        DataContext = this;
    }
}
