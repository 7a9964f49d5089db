/*
 * A WPF window that shows solve log history and its failing and additional elements, and hands
 * every Revit-side action to an external event. Each action follows the same steps: set
 * WaitingForRevit to true, point m_Handler.vSolveHistory at this window, store a
 * SolveHistoryRequest in m_Handler.request, then raise m_ExEvent so Revit runs the handler later
 * in its own API context. The tree view selection sets SelSolveLog, and the data grid selection
 * rebuilds SelSolveLogs, which the purge command checks. The window is its own DataContext.
 */
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.UI;
using GarbeRen;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views;

public partial class SolveHistory : Window
{
    /// <summary>
    /// m_Handler and m_ExEvent are never assigned in this class. Outside code must set both before
    /// any refresh, purge or element command runs. The handler receives the request kind and this
    /// window, and nothing else.
    /// </summary>
    public SolveHistoryHandler m_Handler;
    public ExternalEvent m_ExEvent;
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register(nameof (WaitingForRevit), typeof (bool), typeof (SolveHistory), (PropertyMetadata) null);
    public static readonly DependencyProperty SolveLogGroupsProperty = DependencyProperty.Register(nameof (SolveLogGroups), typeof (ObservableCollection<SolveLogGroup>), typeof (SolveHistory), (PropertyMetadata) null);
    public static readonly DependencyProperty SolveLogsProperty = DependencyProperty.Register(nameof (SolveLogs), typeof (ObservableCollection<SolveLog>), typeof (SolveHistory), (PropertyMetadata) null);
    public static readonly DependencyProperty SelSolveLogProperty = DependencyProperty.Register(nameof (SelSolveLog), typeof (SolveLog), typeof (SolveHistory), (PropertyMetadata) null);
    public static readonly DependencyProperty SelSolveLogsProperty = DependencyProperty.Register(nameof (SelSolveLogs), typeof (ObservableCollection<SolveLog>), typeof (SolveHistory), (PropertyMetadata) null);
    public static readonly DependencyProperty SelRevitFailureProperty = DependencyProperty.Register(nameof (SelRevitFailure), typeof (FailureMessageModel), typeof (SolveHistory), (PropertyMetadata) null);

    public bool WaitingForRevit
    {
      get => Conversions.ToBoolean(this.GetValue(SolveHistory.WaitingForRevitProperty));
      set => this.SetValue(SolveHistory.WaitingForRevitProperty, value);
    }

    public ObservableCollection<SolveLogGroup> SolveLogGroups
    {
        get => (ObservableCollection<SolveLogGroup>) this.GetValue(SolveHistory.SolveLogGroupsProperty);
        set => this.SetValue(SolveHistory.SolveLogGroupsProperty, value);
        }

        public ObservableCollection<SolveLog> SolveLogs
    {
        get => (ObservableCollection<SolveLog>) this.GetValue(SolveHistory.SolveLogsProperty);
        set => this.SetValue(SolveHistory.SolveLogsProperty, value);
        }

        public SolveLog SelSolveLog
    {
        get => (SolveLog) this.GetValue(SolveHistory.SelSolveLogProperty);
        set => this.SetValue(SolveHistory.SelSolveLogProperty, value);
        }

        public ObservableCollection<SolveLog> SelSolveLogs
    {
        get => (ObservableCollection<SolveLog>) this.GetValue(SolveHistory.SelSolveLogsProperty);
        set => this.SetValue(SolveHistory.SelSolveLogsProperty, value);
        }

        public FailureMessageModel SelRevitFailure
    {
        get => (FailureMessageModel) this.GetValue(SolveHistory.SelRevitFailureProperty);
        set => this.SetValue(SolveHistory.SelRevitFailureProperty, value);
        }

        private void Refresh_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{"SolveHistory"}.{"Refresh_Click"}");
        this.RefreshAll();
    }

    /// <summary>
    /// Public so outside code can start a refresh too. Both handler fields are written before
    /// Raise, so when Revit later runs the handler it sees the current window and request.
    /// </summary>
    public void RefreshAll()
    {
        Logger.LogDebug($"{"SolveHistory"}.{"RefreshAll"}");
        this.WaitingForRevit = true;
        this.m_Handler.vSolveHistory = this;
        this.m_Handler.request = SolveHistoryRequest.Refresh;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Clears SelSolveLog, then scans the groups in order and keeps the first log whose IsSelected
    /// is true, returning at once. If no log is selected, SelSolveLog stays null.
    /// </summary>
    private void tvSolveLogGroups_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
    {
      Logger.LogDebug($"{"SolveHistory"}.{"tvSolveLogGroups_SelectedItemChanged"}");
      this.SelSolveLog = null;
      // With two groups where only the third log of the second group is selected, the first group
      // yields nothing and the scan stops on that third log.
      foreach (SolveLogGroup solveLogGroup in this.SolveLogGroups)
      {
        foreach (SolveLog solveLog in solveLogGroup.SolveLogs)
        {
          if (!solveLog.IsSelected)
            continue;
          if (!((object) solveLog).Equals((object) this.SelSolveLog))
            this.SelSolveLog = solveLog;
          return;
        }
      }
    }

    private void dgSolveLogs_SelectedCellsChanged(object sender, SelectedCellsChangedEventArgs e)
    {
      Logger.LogDebug($"{"SolveHistory"}.{"dgSolveLogs_SelectedCellsChanged"}");
      // Assigns a new collection on every change instead of editing the old one in place, so
      // bindings on SelSolveLogs see a new instance. Each selected row is cast to SolveLog.
      this.SelSolveLogs = new ObservableCollection<SolveLog>();
      IEnumerator enumerator = default(IEnumerator);
      try
      {
        enumerator = ((IEnumerable) this.dgSolveLogs.SelectedItems).GetEnumerator();
        while (enumerator.MoveNext())
        {
          SolveLog solveLog = (SolveLog) enumerator.Current;
          this.SelSolveLogs.Add(solveLog);
        }
      }
      finally
      {
        // Disposes the enumerator only when it implements IDisposable.
        if (enumerator is IDisposable)
          ((IDisposable) enumerator).Dispose();
      }
    }

    public ICommand PurgeSolveLogsCommand => new RelayCommand(new Action<object>(this.PurgeSolveLogsCommand_Execute), new Predicate<object>(this.PurgeSolveLogsCommand_CanExecute));

    /// <summary>
    /// SelSolveLogs is created in the constructor, so this count is never read from a null
    /// collection.
    /// </summary>
    private bool PurgeSolveLogsCommand_CanExecute(object obj) => this.SelSolveLogs.Count > 0;

    private void PurgeSolveLogsCommand_Execute(object obj)
    {
      Logger.LogDebug($"{"SolveHistory"}.{"PurgeSolveLogsCommand_Execute"}");
      // The prompt shows how many rows the grid has selected. Any answer other than Yes returns
      // before WaitingForRevit or the handler is touched.
      if (System.Windows.MessageBox.Show("Purge (" + Conversions.ToString(this.dgSolveLogs.SelectedItems.Count) + ") Solve Logs?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
        return;
      this.WaitingForRevit = true;
      this.m_Handler.vSolveHistory = this;
      this.m_Handler.request = SolveHistoryRequest.PurgeSolveLogs;
      this.m_ExEvent.Raise();
    }

    /// <summary>
    /// The parameter is cast to TextNote for both delegates, but neither the check nor the action
    /// reads it. The command is enabled while at least one row of dgFailingElements is selected.
    /// </summary>
    public ICommand CopyFailingElementsCommand => new RelayCommand(new Action<object>(obj => this.CopyFailingElementsCommand_Execute((Autodesk.Revit.DB.TextNote) obj)), new Predicate<object>(obj => this.CopyFailingElementsCommand_CanExecute((Autodesk.Revit.DB.TextNote) obj)));

    private bool CopyFailingElementsCommand_CanExecute(Autodesk.Revit.DB.TextNote textNote) => this.dgFailingElements.SelectedItems.Count >= 1;

    /// <summary>
    /// The handler receives the request kind and this window, not the note or the selected rows.
    /// </summary>
    public void CopyFailingElementsCommand_Execute(Autodesk.Revit.DB.TextNote textNote)
    {
        Logger.LogDebug($"{"SolveHistory"}.{"CopyFailingElementsCommand_Execute"}");
        this.WaitingForRevit = true;
        this.m_Handler.vSolveHistory = this;
        this.m_Handler.request = SolveHistoryRequest.CopyFailingElements;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Same steps as the copy command, with a different request kind. The command is enabled while
    /// dgFailingElements has a selection.
    /// </summary>
    public ICommand SelectFailingElementsCommand => new RelayCommand(new Action<object>(this.SelectFailingElementsCommand_Execute), new Predicate<object>(this.SelectFailingElementsCommand_CanExecute));

    private bool SelectFailingElementsCommand_CanExecute(object obj) => this.dgFailingElements.SelectedItems.Count >= 1;

    private void SelectFailingElementsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{"SolveHistory"}.{"SelectFailingElementsCommand_Execute"}");
        this.WaitingForRevit = true;
        this.m_Handler.vSolveHistory = this;
        this.m_Handler.request = SolveHistoryRequest.SelectFailingElements;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Show variant for failing elements. Like the other element commands, it builds a new
    /// RelayCommand on each read.
    /// </summary>
    public ICommand ShowFailingElementsCommand => new RelayCommand(new Action<object>(this.ShowFailingElementsCommand_Execute), new Predicate<object>(this.ShowFailingElementsCommand_CanExecute));

    private bool ShowFailingElementsCommand_CanExecute(object obj) => this.dgFailingElements.SelectedItems.Count >= 1;

    private void ShowFailingElementsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{"SolveHistory"}.{"ShowFailingElementsCommand_Execute"}");
        this.WaitingForRevit = true;
        this.m_Handler.vSolveHistory = this;
        this.m_Handler.request = SolveHistoryRequest.ShowFailingElements;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Counterpart of the failing-elements copy command, gated on dgAdditionalElements instead. The
    /// TextNote cast parameter goes unused here as well.
    /// </summary>
    public ICommand CopyAdditionalElementsCommand => new RelayCommand(new Action<object>(obj => this.CopyAdditionalElementsCommand_Execute((Autodesk.Revit.DB.TextNote) obj)), new Predicate<object>(obj => this.CopyAdditionalElementsCommand_CanExecute((Autodesk.Revit.DB.TextNote) obj)));

    private bool CopyAdditionalElementsCommand_CanExecute(Autodesk.Revit.DB.TextNote textNote) => this.dgAdditionalElements.SelectedItems.Count >= 1;

    public void CopyAdditionalElementsCommand_Execute(Autodesk.Revit.DB.TextNote textNote)
    {
        Logger.LogDebug($"{"SolveHistory"}.{"CopyAdditionalElementsCommand_Execute"}");
        this.WaitingForRevit = true;
        this.m_Handler.vSolveHistory = this;
        this.m_Handler.request = SolveHistoryRequest.CopyAdditionalElements;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Select variant for additional elements. It is enabled while dgAdditionalElements has at
    /// least one selected row.
    /// </summary>
    public ICommand SelectAdditionalElementsCommand => new RelayCommand(new Action<object>(this.SelectAdditionalElementsCommand_Execute), new Predicate<object>(this.SelectAdditionalElementsCommand_CanExecute));

    private bool SelectAdditionalElementsCommand_CanExecute(object obj) => this.dgAdditionalElements.SelectedItems.Count >= 1;

    private void SelectAdditionalElementsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{"SolveHistory"}.{"SelectAdditionalElementsCommand_Execute"}");
        this.WaitingForRevit = true;
        this.m_Handler.vSolveHistory = this;
        this.m_Handler.request = SolveHistoryRequest.SelectAdditionalElements;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Show variant for additional elements, gated on the same grid as the two commands above.
    /// </summary>
    public ICommand ShowAdditionalElementsCommand => new RelayCommand(new Action<object>(this.ShowAdditionalElementsCommand_Execute), new Predicate<object>(this.ShowAdditionalElementsCommand_CanExecute));

    private bool ShowAdditionalElementsCommand_CanExecute(object obj) => this.dgAdditionalElements.SelectedItems.Count >= 1;

    private void ShowAdditionalElementsCommand_Execute(object obj)
    {
        Logger.LogDebug($"{"SolveHistory"}.{"ShowAdditionalElementsCommand_Execute"}");
        this.WaitingForRevit = true;
        this.m_Handler.vSolveHistory = this;
        this.m_Handler.request = SolveHistoryRequest.ShowAdditionalElements;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// The three collections are created empty before DataContext is set, so bindings and the purge
    /// check never meet null. The handler and external event are not created here.
    /// </summary>
    public SolveHistory()
    {
      this.InitializeComponent();
      this.SolveLogGroups = new ObservableCollection<SolveLogGroup>();
      this.SolveLogs = new ObservableCollection<SolveLog>();
      this.SelSolveLogs = new ObservableCollection<SolveLog>();
      this.DataContext = this;
    }
}
