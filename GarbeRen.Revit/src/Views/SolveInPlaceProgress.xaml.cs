/*
 * Shows a progress window while the open Revit document is solved in place, with Revit doing the
 * work through an external event. The constructor stores the spec file, option selections and 3D
 * and plan-view choices, stamps the start time, marks solving as running and binds the window to
 * itself. When the window loads, those values are copied onto the shared SolveHandler together
 * with a reference back to this window, and then the event is raised. The constructor does not set
 * m_Handler or m_ExEvent, so the caller must assign both before the window is shown. Closing stays
 * blocked while IsSolving is true.
 */
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Controls;
using System.Runtime.CompilerServices;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Common.Models;
using System.Windows.Input;
using System.Windows.Shell;
using GarbeRen.Common;
using System.Linq.Expressions;
using Newtonsoft.Json;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using static Microsoft.VisualBasic.Conversion;
using static Microsoft.VisualBasic.Interaction;
#nullable disable

namespace GarbeRen.Revit.Views;

[Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
public partial class SolveInPlaceProgress : Window
{
    /// <summary>
    /// It is registered with no metadata, so it reads false until the constructor sets it to true.
    /// As a dependency property, its changes reach XAML bindings and the close command's check.
    /// </summary>
    public static readonly DependencyProperty IsSolvingProperty = DependencyProperty.Register("IsSolving", typeof(bool), typeof(SolveInPlaceProgress));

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

    public static readonly DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(SolveInPlaceProgress));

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

    public static readonly DependencyProperty ElapsedTimeProperty = DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(SolveInPlaceProgress));

    public TimeSpan ElapsedTime
    {
        get
        {
            object value = GetValue(ElapsedTimeProperty);
            TimeSpan result;
            // The property is registered as a nullable TimeSpan with no default, so it holds null
            // until it is first set. Unboxing null to TimeSpan would throw, so an unset value
            // reads as 00:00:00.
            if (value == null)
            {
                TimeSpan timeSpan = default(TimeSpan);
                result = timeSpan;
            }
            else
            {
                result = (TimeSpan)value;
            }
            return result;
        }
        set
        {
            SetValue(ElapsedTimeProperty, value);
        }
    }

    public SolveHandler m_Handler;

    public ExternalEvent m_ExEvent;

    public Document doc;

    public string lspecfile;

    public string SolveFilePath;

    public List<OptSel> OptSels;

    public bool ThreeD;

    public bool ThreeDActiveView;

    public bool ThreeDSelViews;

    public bool ThreeDAndPlans;

    public List<ViewModel> ViewPlans;

    public bool Mirror;

    public bool ExecRoutines;

    public List<ScopeBoxOpt> ScopeBoxOpts;

    public bool SolveInPlace;

    /// <summary>
    /// Runs once the window is shown. Raise only queues the handler for Revit to call later,
    /// outside this method, so every setting must be on the handler before Raise.
    /// </summary>
    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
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

    /// <summary>
    /// Drops the application's reference to this window, disposes the external event and clears the
    /// handler field, so the closed window holds neither of them.
    /// </summary>
    private void Window_Closed(object sender, EventArgs e)
    {
        ExtApp.thisApp.SolveInPlaceProgress = null;
        DataContext = null;
        m_ExEvent.Dispose();
        m_ExEvent = null;
        m_Handler = null;
    }

    /// <summary>
    /// Each read builds a new RelayCommand whose can-execute delegate re-reads IsSolving. Closing
    /// is therefore refused while solving is flagged and allowed as soon as IsSolving becomes
    /// false.
    /// </summary>
    public ICommand CloseCommand
    {
        get
        {
            return new RelayCommand(delegate (object param)
            {
                CloseCommand_Execute();
            }, delegate (object param)
            {
                return CloseCommand_CanExecute();
            });
        }
    }

    private bool CloseCommand_CanExecute()
    {
        if (IsSolving == true)
            return false;
        return true;
    }

    private void CloseCommand_Execute()
    {
        Logger.LogDebug(nameof(SolveInPlaceProgress) + "." + nameof(CloseCommand_Execute));
        Close();
    }

    public SolveInPlaceProgress(UIApplication uiapp, Document _doc, string _lspecfile, List<OptSel> _OptSels, bool _3D, bool _3D_Active, bool _3D_SelViews, bool _3D_Plans, List<ViewModel> _ViewPlans)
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
        StartTime = DateAndTime.Now;
        IsSolving = true;
        // Binding to itself lets the XAML read IsSolving, StartTime and ElapsedTime straight from
        // the window.
        DataContext = this;
    }
}
