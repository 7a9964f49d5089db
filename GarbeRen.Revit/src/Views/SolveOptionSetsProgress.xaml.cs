/*
 * Shows a progress window while option sets are solved against the selected project files. The
 * constructor stores the export choices and counts the expected steps into MaxValue. Window_Loaded
 * copies these choices onto the shared handler, passes the window in as its progress target, and
 * raises the Revit external event. The handler then reports through the dependency properties,
 * which the XAML binds to through DataContext. Cancelling sets AbortSolve, closing is refused
 * until that flag is set, and Window_Closed releases the event and the handler.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit.Views;

public partial class SolveOptionSetsProgress : Window, ISolveProgress
{
    /// <summary>
    /// Receives every setting in Window_Loaded, so it must be assigned before the window is shown.
    /// </summary>
    public SolveHandler m_Handler;

    /// <summary>
    /// Raised once on load and disposed when the window closes.
    /// </summary>
    public ExternalEvent m_ExEvent;

    public string lspecfile;

    public List<OptSet> OptSets;

    public List<RevitProjectFile> SelProjectFiles;

    public List<ViewModel> ExportViews;

    public bool ExportFBX;
    public bool ExportIFC;
    public bool ExportXray;

    public bool Mirror;

    public bool ExecRoutines;

    public bool CloudModel;
    public string OutputCategory;

    public bool ExportPDF;

    public static readonly DependencyProperty IsSolvingProperty =
        DependencyProperty.Register("IsSolving", typeof(bool), typeof(SolveOptionSetsProgress));

    public static readonly DependencyProperty MessageProperty =
        DependencyProperty.Register("Message", typeof(string), typeof(SolveOptionSetsProgress));

    public static readonly DependencyProperty MaxValueProperty =
        DependencyProperty.Register("MaxValue", typeof(int), typeof(SolveOptionSetsProgress));

    public static readonly DependencyProperty CurrentValueProperty =
        DependencyProperty.Register("CurrentValue", typeof(int), typeof(SolveOptionSetsProgress));

    public static readonly DependencyProperty StartTimeProperty =
        DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(SolveOptionSetsProgress));

    public static readonly DependencyProperty ElapsedTimeProperty =
        DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(SolveOptionSetsProgress));

    public static readonly DependencyProperty EstimatedTimeRemainingProperty =
        DependencyProperty.Register("EstimatedTimeRemaining", typeof(TimeSpan?), typeof(SolveOptionSetsProgress));

    public static readonly DependencyProperty FinishTimeProperty =
        DependencyProperty.Register("FinishTime", typeof(DateTime?), typeof(SolveOptionSetsProgress));

    /// <summary>
    /// Set by the cancel command. While it is false, closing the window is refused.
    /// </summary>
    public static readonly DependencyProperty AbortSolveProperty =
        DependencyProperty.Register("AbortSolve", typeof(bool), typeof(SolveOptionSetsProgress));

    public bool IsSolving
    {
        get => (bool)GetValue(IsSolvingProperty);
        set { SetValue(IsSolvingProperty, value); }
    }

    public string Message
    {
        get => (string)GetValue(MessageProperty);
        set { SetValue(MessageProperty, value); }
    }

    public int MaxValue
    {
        get => (int)GetValue(MaxValueProperty);
        set { SetValue(MaxValueProperty, value); }
    }

    public int CurrentValue
    {
        get => (int)GetValue(CurrentValueProperty);
        set { SetValue(CurrentValueProperty, value); }
    }

    public DateTime StartTime
    {
        // The property is registered without a default, so its stored value starts as null; the
        // cast with ?? returns default(DateTime) in that case instead of throwing.
        get => GetValue(StartTimeProperty) as DateTime? ?? default(DateTime);
        set { SetValue(StartTimeProperty, value); }
    }

    public TimeSpan ElapsedTime
    {
        get => GetValue(ElapsedTimeProperty) as TimeSpan? ?? default(TimeSpan);
        set { SetValue(ElapsedTimeProperty, value); }
    }

    public TimeSpan EstimatedTimeRemaining
    {
        get => GetValue(EstimatedTimeRemainingProperty) as TimeSpan? ?? default(TimeSpan);
        set { SetValue(EstimatedTimeRemainingProperty, value); }
    }

    public DateTime FinishTime
    {
        get => GetValue(FinishTimeProperty) as DateTime? ?? default(DateTime);
        set { SetValue(FinishTimeProperty, value); }
    }

    public bool AbortSolve
    {
        get => (bool)GetValue(AbortSolveProperty);
        set { SetValue(AbortSolveProperty, value); }
    }

    /// <summary>
    /// Settings are pushed in one batch just before Raise, so the handler reads a complete request.
    /// Raise only queues the handler; Revit runs it later in its API context.
    /// </summary>
    private void Window_Loaded(object sender, System.Windows.RoutedEventArgs e)
    {
        m_Handler.SolveOptionSetsProgress = this;
        m_Handler.lspecFile = lspecfile;
        m_Handler.ExportViews = ExportViews;
        m_Handler.ExportFBX = ExportFBX;
        m_Handler.ExportIFC = ExportIFC;
        m_Handler.ExportXray = ExportXray;
        m_Handler.Mirror = Mirror;
        m_Handler.ExecRoutines = ExecRoutines;
        m_Handler.CloudModel = CloudModel;
        m_Handler.OutputCategory = OutputCategory;
        m_Handler.ExportPDF = ExportPDF;
        m_Handler.request = SolveRequest.SolveOptionSets;
        m_Handler.OptSets = OptSets;
        m_Handler.SelProjectFiles = SelProjectFiles;
        m_ExEvent.Raise();
    }
    /// <summary>
    /// Only AbortSolve decides here; a close attempt while it is false shows a message and is
    /// cancelled.
    /// </summary>
    private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
    {
        if (AbortSolve == false)
        {
            Interaction.MsgBox("Please cancel or allow solve to finish before closing");
            e.Cancel = true;
        }
    }
    /// <summary>
    /// Clears the application's reference to this window and drops the event and handler, so a
    /// later solve must build a new window.
    /// </summary>
    private void Window_Closed(object sender, EventArgs e)
    {
        ExtApp.thisApp.SolveOptionSetsProgress = null;
        DataContext = null;
        m_ExEvent.Dispose();
        m_ExEvent = null;
        m_Handler = null;
    }

    private delegate void WakeUpDelegate();

    private void WakeUpInvoke()
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsProgress)}.{nameof(WakeUpInvoke)}");
        Focus();
    }

    public void WakeUp()
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsProgress)}.{nameof(WakeUp)}");
        // Invoke runs on the window's UI thread at Background priority and blocks the caller until
        // the focus call has run, so it can be called from a non-UI thread.
        pbar.Dispatcher.Invoke(DispatcherPriority.Background, new WakeUpDelegate(WakeUpInvoke));
    }

    public SolveOptionSetsProgress(string _lspecfile, List<OptSet> _OptSets, List<RevitProjectFile> _SelProjectFiles,
        List<ViewModel> _ExportViews, bool exportFbx, bool exportIfc, bool exportXray, bool mirror, bool execRoutines,
        bool cloudModel, string outputCategory = null, bool exportPdf = false)
    {
        InitializeComponent();

        lspecfile = _lspecfile;
        ExportFBX = exportFbx;
        ExportIFC = exportIfc;
        ExportXray = exportXray;
        Mirror = mirror;
        ExecRoutines = execRoutines;
        OptSets = _OptSets;
        SelProjectFiles = _SelProjectFiles;
        ExportViews = _ExportViews;
        CloudModel = cloudModel;
        // A null or whitespace category falls back to the shared option-sets default.
        OutputCategory = string.IsNullOrWhiteSpace(outputCategory)
            ? GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory
            : outputCategory;
        ExportPDF = exportPdf;

        // MaxValue counts one step for each pair of option set and project file that will be
        // solved, so it adds up across all option sets.
        foreach (var os in OptSets)
        {
            // A new default selection list is fetched for each option set, so selections from one
            // set never carry into the next.
            var optsels1 = GarbeRenXml.GetDefaultOptSetOptSels(lspecfile, true);
            foreach (var osTmp in os.OptSels.ToList())
            {
                optsels1.Add(osTmp);

                // Adds the group's code as a selection once when it is missing. This lets rules
                // that test the group code match any member option.
                if (!string.IsNullOrEmpty(osTmp.OptGroup.Code))
                    if (optsels1.Where(osTmp1 => osTmp1.Code == osTmp.OptGroup.Code).ToList().Count<OptSel>() < 1)
                        optsels1.Add(new OptSel(osTmp.OptGroup.Code, osTmp.OptGroup.Name, false));
            }

            // ALWAYS is always present, and MIRROR is present only when mirroring is on, so file
            // rules can test these codes.
            optsels1.Add(new OptSel("ALWAYS", "", false));

            if (Mirror) optsels1.Add(new OptSel("MIRROR", "", false));

            // A file with no rule counts for every set. Example: with 2 sets and 3 files, where
            // one file's rule holds only for the first set, MaxValue = 3 + 2 = 5.
            foreach (var file1 in SelProjectFiles)
                if (string.IsNullOrEmpty(file1.Rule)) MaxValue += 1;
                else
                {
                    if (OptionRule.SolveRule(optsels1, file1.Rule)) MaxValue += 1;
                }
        }

        StartTime = DateAndTime.Now;
        IsSolving = true;
        // Binding to itself lets the XAML read IsSolving, MaxValue and the other properties
        // directly.
        DataContext = this;
    }

    /// <summary>
    /// A new RelayCommand is built on each read. Its CanExecute turns false once AbortSolve is set,
    /// so the command cannot be run a second time.
    /// </summary>
    public ICommand CancelCommand => new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);

    private bool CancelCommand_CanExecute(object obj)
    {
        if (AbortSolve) return false;

        return true;
    }

    /// <summary>
    /// Only sets the flag; stopping the solve is left to whatever polls AbortSolve.
    /// </summary>
    private void CancelCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsProgress)}.{nameof(CancelCommand_Execute)}");
        AbortSolve = true;
    }
}
