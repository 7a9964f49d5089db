/*
 * Shows a progress window while only a chosen set of elements is solved in place, with Revit
 * running the work through an external event. The constructor keeps the spec file, the selected
 * elements and the 3D and plan-view choices, records the start time and flags solving as running.
 * On load those values go onto the shared SolveHandler with a reference back to this window, the
 * request is set to the partial in-place solve, and the event is raised. m_Handler and m_ExEvent
 * are public fields that the caller fills before showing the window. Closing is refused while
 * IsSolving is true.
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
public partial class SolveInPlaceProgressPartial : Window
{
    /// <summary>
    /// It defaults to false. The constructor turns it on, and the close command's can-execute check
    /// reads it.
    /// </summary>
    public static readonly DependencyProperty IsSolvingProperty = DependencyProperty.Register("IsSolving", typeof(bool), typeof(SolveInPlaceProgressPartial));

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

    public static readonly DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(SolveInPlaceProgressPartial));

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

    public static readonly DependencyProperty ElapsedTimeProperty = DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(SolveInPlaceProgressPartial));

    public TimeSpan ElapsedTime
    {
        get
        {
            object value = GetValue(ElapsedTimeProperty);
            TimeSpan result;
            // Nothing is stored until the first set, because the property is nullable with no
            // default. A null value maps to zero elapsed time instead of failing the unboxing
            // cast.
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

    public List<ScopeBoxOpt> ScopeBoxOpts;

    public bool SolveInPlace;

    public List<Element> SelElems;

    public bool ThreeD;

    public bool ThreeDActiveView;

    public bool ThreeDSelViews;

    public bool ThreeDAndPlans;

    public List<ViewModel> ViewPlans;

    /// <summary>
    /// Unlike the whole-document window, the handler receives the selected elements rather than
    /// option selections. All fields are copied before Raise because the handler reads them only
    /// when Revit later invokes it.
    /// </summary>
    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        m_Handler.SolveInPlaceProgressPartial = this;
        m_Handler.request = SolveRequest.SolveInPlacePartial;
        m_Handler.lspecFile = lspecfile;
        m_Handler.SolveFilePath = SolveFilePath;
        m_Handler.SelElems = SelElems;
        m_Handler.ThreeD = ThreeD;
        m_Handler.ThreeDActiveView = ThreeDActiveView;
        m_Handler.ThreeDSelViews = ThreeDSelViews;
        m_Handler.ThreeDAndPlans = ThreeDAndPlans;
        m_Handler.ViewPlans = ViewPlans;
        m_ExEvent.Raise();
    }

    /// <summary>
    /// Disposes the external event and then clears the handler and data context once the window is
    /// gone.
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
    /// A fresh command object is returned on every read. Its can-execute delegate asks IsSolving
    /// each time it is queried.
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
        Logger.LogDebug(nameof(SolveInPlaceProgressPartial) + "." + nameof(CloseCommand_Execute));
        Close();
    }

    public SolveInPlaceProgressPartial(UIApplication uiapp, Document _doc, string _lspecfile, List<Element> _SelElems, bool _3D, bool _3D_Active, bool _3D_SelViews, bool _3D_Plans, List<ViewModel> _ViewPlans)
    {
        InitializeComponent();
        doc = _doc;
        lspecfile = _lspecfile;
        // The list is stored as given and passed on to the handler when the window loads.
        SelElems = _SelElems;
        ThreeD = _3D;
        ThreeDActiveView = _3D_Active;
        ThreeDSelViews = _3D_SelViews;
        ThreeDAndPlans = _3D_Plans;
        ViewPlans = _ViewPlans;
        StartTime = DateAndTime.Now;
        IsSolving = true;
        // Self-binding exposes the dependency properties above to the XAML.
        DataContext = this;
    }
}
