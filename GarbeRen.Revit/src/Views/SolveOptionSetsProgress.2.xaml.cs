/*
 * A progress window that runs an option-set solve over the selected Revit project files by handing
 * the work to a Revit external event. The constructor copies the solve settings into fields and
 * sets MaxValue to the number of pairs of option set and project file that will be processed. On
 * load, those settings are copied onto the handler, the handler gets a reference back to this
 * window, and the event is raised. The cancel command sets AbortSolve, which is also the only
 * thing that lets the window close. On close, the window releases the event and clears the
 * application's reference to it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using Microsoft.VisualBasic;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Common;

namespace GarbeRen.Revit.Views;

/// <summary>
/// Interaction logic for SolveOptionSetsProgress.xaml
/// </summary>
public partial class SolveOptionSetsProgress : Window, ISolveProgress
{
    /// <summary>
    /// The caller must assign this before the window loads, because Window_Loaded writes every
    /// setting onto it without a null check.
    /// </summary>
    public SolveHandler m_Handler;
    /// <summary>
    /// Raised once from Window_Loaded so the handler runs in Revit's API context, then disposed in
    /// Window_Closed; like m_Handler, it must be set before the window loads.
    /// </summary>
    public Autodesk.Revit.UI.ExternalEvent m_ExEvent;

    /// <summary>
    /// Passed to GetDefaultOptSetOptSels for each option set when the constructor counts MaxValue,
    /// and later handed to the handler.
    /// </summary>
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

    /// <summary>
    /// Set to true at the end of the constructor; nothing in this class sets it back to false.
    /// </summary>
    public bool IsSolving
    {
        get { return (bool)GetValue(IsSolvingProperty); }
        set { SetValue(IsSolvingProperty, value); }
    }
    public static readonly DependencyProperty IsSolvingProperty =
        DependencyProperty.Register("IsSolving", typeof(bool), typeof(SolveOptionSetsProgress));

    public string Message
    {
        get { return (string)GetValue(MessageProperty); }
        set { SetValue(MessageProperty, value); }
    }
    public static readonly DependencyProperty MessageProperty =
        DependencyProperty.Register("Message", typeof(string), typeof(SolveOptionSetsProgress));

    /// <summary>
    /// Counted in the constructor as one unit per option set for each project file that will be
    /// solved for it.
    /// </summary>
    public int MaxValue
    {
        get { return (int)GetValue(MaxValueProperty); }
        set { SetValue(MaxValueProperty, value); }
    }
    public static readonly DependencyProperty MaxValueProperty =
        DependencyProperty.Register("MaxValue", typeof(int), typeof(SolveOptionSetsProgress));

    public int CurrentValue
    {
        get { return (int)GetValue(CurrentValueProperty); }
        set { SetValue(CurrentValueProperty, value); }
    }
    public static readonly DependencyProperty CurrentValueProperty =
        DependencyProperty.Register("CurrentValue", typeof(int), typeof(SolveOptionSetsProgress));

    /// <summary>
    /// Registered as a nullable DateTime, so the getter falls back to default(DateTime) while the
    /// value is still unset.
    /// </summary>
    public DateTime StartTime
    {
        get { return (DateTime)(GetValue(StartTimeProperty) ?? default(DateTime)); }
        set { SetValue(StartTimeProperty, value); }
    }
    public static readonly DependencyProperty StartTimeProperty =
        DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(SolveOptionSetsProgress));

    public TimeSpan ElapsedTime
    {
        get { return (TimeSpan)(GetValue(ElapsedTimeProperty) ?? default(TimeSpan)); }
        set { SetValue(ElapsedTimeProperty, value); }
    }
    public static readonly DependencyProperty ElapsedTimeProperty =
        DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(SolveOptionSetsProgress));

    public TimeSpan EstimatedTimeRemaining
    {
        get { return (TimeSpan)(GetValue(EstimatedTimeRemainingProperty) ?? default(TimeSpan)); }
        set { SetValue(EstimatedTimeRemainingProperty, value); }
    }
    public static readonly DependencyProperty EstimatedTimeRemainingProperty =
        DependencyProperty.Register("EstimatedTimeRemaining", typeof(TimeSpan?), typeof(SolveOptionSetsProgress));

    public DateTime FinishTime
    {
        get { return (DateTime)(GetValue(FinishTimeProperty) ?? default(DateTime)); }
        set { SetValue(FinishTimeProperty, value); }
    }
    public static readonly DependencyProperty FinishTimeProperty =
        DependencyProperty.Register("FinishTime", typeof(DateTime?), typeof(SolveOptionSetsProgress));


    /// <summary>
    /// Set only by the cancel command in this class; it both disables that command and allows
    /// Window_Closing to let the window close.
    /// </summary>
    public bool AbortSolve
    {
        get { return (bool)GetValue(AbortSolveProperty); }
        set { SetValue(AbortSolveProperty, value); }
    }
    public static readonly DependencyProperty AbortSolveProperty =
        DependencyProperty.Register("AbortSolve", typeof(bool), typeof(SolveOptionSetsProgress));


    /// <summary>
    /// The settings must reach the handler before Raise, because the handler reads them when the
    /// event runs.
    /// </summary>
    private void Window_Loaded(object sender, RoutedEventArgs e)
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

        // Raise only signals the event; Revit calls the handler later, so this method returns
        // before any solving happens.
        m_ExEvent.Raise();
    }

    private void Window_Closing(object sender, CancelEventArgs e)
    {
        // While AbortSolve is false, closing is refused and a modal message box asks the user to
        // cancel first.
        if (!AbortSolve)
        {
            Interaction.MsgBox("Please cancel or allow solve to finish before closing", MsgBoxStyle.ApplicationModal);
            e.Cancel = true;
        }
    }

    private void Window_Closed(object sender, EventArgs e)
    {
        // Clears the application's reference so a later solve can open a new window.
        ExtApp.thisApp.SolveOptionSetsProgress = null;
        DataContext = null;
        // Disposing the event is what lets Revit free it; the fields are then nulled so this
        // closed window holds no handler.
        m_ExEvent.Dispose();
        m_ExEvent = null;
        m_Handler = null;
    }

    private delegate void WakeUpDelegate();
    private void WakeUpInvoke()
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsProgress)}.{nameof(WakeUpInvoke)}");

        // Bring window to front
        Focus();
    }
    public void WakeUp()
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsProgress)}.{nameof(WakeUp)}");

        // Marshals onto the progress bar's UI thread; Invoke is synchronous, so the caller waits
        // until Focus has run.
        pbar.Dispatcher.Invoke(new WakeUpDelegate(WakeUpInvoke), System.Windows.Threading.DispatcherPriority.Normal);
    }

    public ICommand CancelCommand
    {
        // Each read builds a new RelayCommand, and its CanExecute reads AbortSolve directly.
        get => new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
    }

    private bool CancelCommand_CanExecute(object obj)
    {
        // Abort can only be set once
        if (AbortSolve) return false;
        return true;
    }

    private void CancelCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SolveOptionSetsProgress)}.{nameof(CancelCommand_Execute)}");

        // Signal cancel
        AbortSolve = true;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="SolveOptionSetsProgress" /> class.
    /// </summary>
    /// <param name="_lspecfile">The _lspecfile.</param>
    /// <param name="_OptSets">The _opt sets.</param>
    /// <param name="_SelProjectFiles">The _sel project files.</param>
    /// <param name="_ExportViews">The _export views.</param>
    /// <param name="exportFbx">if set to <c>true</c> [export FBX].</param>
    /// <param name="exportIfc">if set to <c>true</c> [export IFC].</param>
    /// <param name="exportXray">if set to <c>true</c> [export xray].</param>
    /// <param name="mirror">if set to <c>true</c> [mirror].</param>
    /// <param name="execRoutines">if set to <c>true</c> [execute routines].</param>
    /// <param name="cloudModel">if set to <c>true</c> [cloud model].</param>
    /// <param name="outputCategory">The output category.</param>
    /// <param name="exportPdf">if set to <c>true</c> [export PDF].</param>
    public SolveOptionSetsProgress(string _lspecfile, List<OptSet> _OptSets, List<RevitProjectFile> _SelProjectFiles, List<ViewModel> _ExportViews, bool exportFbx, bool exportIfc, bool exportXray, bool mirror, bool execRoutines, bool cloudModel, string? outputCategory = null, bool exportPdf = false)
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
        // A null, empty or whitespace category falls back to GarbeRenDefaults.OptionSetsCategory.
        OutputCategory = string.IsNullOrWhiteSpace(outputCategory) ? GarbeRenDefaults.OptionSetsCategory : outputCategory!;
        ExportPDF = exportPdf;

        foreach (OptSet optSet in OptSets)
        {
            // A fresh default list is loaded for every option set, so selections added for one set
            // do not carry into the next set's rule checks.
            var optSels = GarbeRen.Common.GarbeRenXml.GetDefaultOptSetOptSels(lspecfile, true);
            foreach (OptSel gbm in optSet.OptSels.ToList())
            {
                optSels.Add(gbm);
                // When a selection belongs to a group with a code, that group's code is added once
                // as its own selection. For example, two selections in group G1 add a single G1
                // entry.
                if (!string.IsNullOrEmpty(gbm.OptGroup.Code))
                    if (optSels.Where(osTmp => osTmp.Code == gbm.OptGroup.Code).ToList().Count < 1)
                        optSels.Add(new OptSel(gbm.OptGroup.Code, gbm.OptGroup.Name, false));
            }

            // Add default selections
            optSels.Add(new OptSel("ALWAYS", "", false));
            // MIRROR joins the selections only when mirroring is on, so rules can test for it the
            // same way as ALWAYS.
            if (Mirror)
                optSels.Add(new OptSel("MIRROR", "", false));
            // For example, with 2 option sets and 3 files, where one file's rule fails for one
            // set, MaxValue ends at 2 × 3 − 1 = 5.
            foreach (RevitProjectFile pf in SelProjectFiles)
            {
                if (string.IsNullOrEmpty(pf.Rule))
                    MaxValue += 1;
                else
                {
                    // The rule is evaluated against this option set's full selection list,
                    // including defaults, group codes, ALWAYS and MIRROR.
                    if (OptionRule.SolveRule(optSels, pf.Rule))
                        MaxValue += 1;
                }
            }

        }


        // DateAndTime.Now gives local time, the same value as DateTime.Now.
        StartTime = DateAndTime.Now;
        IsSolving = true;


        // Setting the window as its own DataContext lets the XAML bind to these dependency
        // properties and CancelCommand.
        DataContext = this;
    }
}
