/*
 * Shows a progress window for an in-place solve and hands the solve to Revit through an external
 * event. The constructor captures the spec file, option selections, 3D flags and view list,
 * records the start time and puts the window in the solving state. The caller must then assign
 * m_Handler and m_ExEvent before the window loads. On load, the captured values are copied onto
 * the handler, the request is set to SolveInPlace and the event is raised. Closing detaches the
 * window from the app, disposes the event and drops both references.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;

namespace GarbeRen.Revit.Views;

public partial class SolveInPlaceProgress : Window
{
    /// <summary>
    /// Supplied by the caller after construction; Window_Loaded writes the solve inputs and a
    /// back-reference to this window onto it.
    /// </summary>
    public SolveHandler m_Handler;
    /// <summary>
    /// Must be non-null by the time the window loads, because Window_Loaded raises it with no null
    /// check; Window_Closed disposes it.
    /// </summary>
    public ExternalEvent m_ExEvent;
    public Autodesk.Revit.DB.Document doc;

    public string lspecfile;
    /// <summary>
    /// The constructor never sets this, so the handler receives null unless the caller assigns it
    /// before the window loads.
    /// </summary>
    public string SolveFilePath;
    public List<Common.Models.OptSel> OptSels;
    public bool ThreeD;
    public bool ThreeDActiveView;
    public bool ThreeDSelViews;
    public bool ThreeDAndPlans;
    public List<ViewModel> ViewPlans;

    public bool Mirror;
    public bool ExecRoutines;
    public List<ScopeBoxOpt> ScopeBoxOpts;
    public bool SolveInPlace;

    // 'Solving member variables

    public static readonly DependencyProperty IsSolvingProperty = DependencyProperty.Register("IsSolving", typeof(bool), typeof(SolveInPlaceProgress));

    public static readonly DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(SolveInPlaceProgress));

    public static readonly DependencyProperty ElapsedTimeProperty = DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(SolveInPlaceProgress));

    public bool IsSolving
    {
        get
        {
            return Conversions.ToBoolean(GetValue(IsSolvingProperty));
        }
        set
        {
            SetValue(IsSolvingProperty, value);
        }
    }

    public DateTime StartTime
    {
        get
        {
            return Conversions.ToDate(GetValue(StartTimeProperty));
        }
        set
        {
            SetValue(StartTimeProperty, value);
        }
    }

    public TimeSpan ElapsedTime
    {
        get
        {
            object value = GetValue(ElapsedTimeProperty);
            // The property is registered as TimeSpan? with no default, so an unset value reads as
            // null and comes back as TimeSpan.Zero (00:00:00) instead of failing the unboxing
            // cast.
            if (value == null)
            {
                TimeSpan result = default;
                return result;
            }

            return (TimeSpan)value;
        }

        set
        {
            SetValue(ElapsedTimeProperty, value);
        }
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // The handler gets this window first so it can report back to it, and Raise comes after
        // every assignment so the handler sees the full set of inputs when Revit calls it.
        m_Handler.SolveInPlaceProgress = this;
        m_Handler.request = SolveRequest.SolveInPlace;
        m_Handler.lspecFile = lspecfile;
        m_Handler.SolveFilePath = SolveFilePath;
        m_Handler.OptSels = OptSels;
        m_Handler.ThreeD = ThreeD;
        m_Handler.ThreeDActiveView = ThreeDActiveView;
        m_Handler.ThreeDSelViews = ThreeDSelViews;
        m_Handler.ThreeDAndPlans = ThreeDAndPlans;
        m_Handler.ViewPlans = ViewPlans;

        m_ExEvent.Raise();

    }

    private void Window_Closed(object sender, EventArgs e)
    {
        // The app-level reference is cleared first, and the external event is disposed before its
        // field is nulled, since after that nothing here could reach it.
        ExtApp.thisApp.SolveInPlaceProgress = null;
        DataContext = null;
        m_ExEvent.Dispose();
        m_ExEvent = null;
        m_Handler = null;
    }

    public ICommand CloseCommand
    {
        get
        {
            // A new RelayCommand is built on every read, and its predicate defers to
            // CloseCommand_CanExecute, so Close is unavailable while IsSolving is true.
            return new RelayCommand(new Action<object>((a0) => CloseCommand_Execute()), new Predicate<object>((a0) => CloseCommand_CanExecute()));
        }
    }

    private bool CloseCommand_CanExecute()
    {
        if (IsSolving)
            return false;
        return true;
    }

    private void CloseCommand_Execute()
    {
        Logger.LogDebug($"{nameof(SolveInPlaceProgress)}.{nameof(CloseCommand_Execute)}");
        Close();
    }

    public SolveInPlaceProgress(UIApplication uiapp, Autodesk.Revit.DB.Document _doc, string _lspecfile, List<Common.Models.OptSel> _OptSels, bool _3D, bool _3D_Active, bool _3D_SelViews, bool _3D_Plans, List<ViewModel> _ViewPlans)
    {
        InitializeComponent();
        doc = _doc;
        lspecfile = _lspecfile;
        OptSels = _OptSels;
        ThreeD = _3D;
        ThreeDActiveView = _3D_Active;
        ThreeDSelViews = _3D_SelViews;
        ThreeDAndPlans = _3D_Plans;
        ViewPlans = _ViewPlans;
        StartTime = DateTime.Now;
        // Starting in the solving state keeps CloseCommand disabled, and nothing in this class
        // clears the flag, so it has to be reset from outside, for example through the window
        // reference the handler receives in Window_Loaded.
        IsSolving = true;
        // Binding to the window itself lets the XAML read IsSolving, StartTime, ElapsedTime and
        // CloseCommand directly.
        DataContext = this;
    }
    
}
