/*
 * Shows progress for a partial in-place solve limited to selected elements and passes the work to
 * Revit through an external event. It follows the same pattern as the full in-place window, but it
 * carries a list of selected elements instead of option selections and asks for the
 * SolveInPlacePartial request. The constructor stores the inputs, records the start time and
 * enters the solving state, and the caller assigns m_Handler and m_ExEvent afterwards. On load,
 * the inputs are pushed onto the handler and the event is raised. On close, the event is disposed
 * and the references are released.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    public partial class SolveInPlaceProgressPartial: Window
    {
        /// <summary>
        /// Window_Loaded overwrites the request and the input fields it assigns, so any earlier
        /// values in those handler fields are replaced.
        /// </summary>
        public SolveHandler m_Handler;
        /// <summary>
        /// Needs to be assigned before Loaded fires, because it is raised there without a null
        /// check; it is disposed on close.
        /// </summary>
        public ExternalEvent m_ExEvent;
        public Autodesk.Revit.DB.Document doc;

        public string lspecfile;
        /// <summary>
        /// The constructor does not set this, so the handler receives null unless the caller
        /// assigns it before the window loads.
        /// </summary>
        public string SolveFilePath;
        public List<ScopeBoxOpt> ScopeBoxOpts;
        public bool SolveInPlace;
        /// <summary>
        /// The elements the partial solve is restricted to; the same list instance is handed to the
        /// handler, so later changes to it are visible there.
        /// </summary>
        public List<Element> SelElems;
        public bool ThreeD;
        public bool ThreeDActiveView;
        public bool ThreeDSelViews;
        public bool ThreeDAndPlans;
        public List<ViewModel> ViewPlans;

        // 'Solving member variables

        public static readonly DependencyProperty IsSolvingProperty = DependencyProperty.Register("IsSolving", typeof(bool), typeof(GarbeRen.Revit.Views.SolveInPlaceProgressPartial));

        public static readonly DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(GarbeRen.Revit.Views.SolveInPlaceProgressPartial));

        public static readonly DependencyProperty ElapsedTimeProperty = DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(GarbeRen.Revit.Views.SolveInPlaceProgressPartial));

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
                // An unset nullable dependency property yields null, and casting that to TimeSpan
                // would throw on unboxing, so TimeSpan.Zero is returned instead.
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
            m_Handler.SolveInPlaceProgressPartial = this;
            // This request value is what separates this run from a full in-place solve, which
            // fills the same handler fields except that it passes OptSels instead of SelElems.
            m_Handler.request = SolveRequest.SolveInPlacePartial;
            m_Handler.lspecFile = lspecfile;
            m_Handler.SolveFilePath = SolveFilePath;
            m_Handler.SelElems = SelElems;
            m_Handler.ThreeD = ThreeD;
            m_Handler.ThreeDActiveView = ThreeDActiveView;
            m_Handler.ThreeDSelViews = ThreeDSelViews;
            m_Handler.ThreeDAndPlans = ThreeDAndPlans;
            m_Handler.ViewPlans = ViewPlans; 
            // Raised only after every input is assigned, so the handler has the complete set when
            // Revit invokes it.
            m_ExEvent.Raise();
        }

        private void Window_Closed(object sender, System.EventArgs e)
        {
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
                return new RelayCommand(new Action<object>((a0) => CloseCommand_Execute()), new Predicate<object>((a0) => CloseCommand_CanExecute()));
            }
        }

        private bool CloseCommand_CanExecute()
        {
            // IsSolving is set true in the constructor and never reset in this class, so Close
            // stays blocked until code outside the window clears the flag, for instance through
            // the reference the handler gets in Window_Loaded.
            if (IsSolving)
                return false;
            return true;
        }

        private void CloseCommand_Execute()
        {
            // Logs the command name before closing; closing then runs Window_Closed, which
            // disposes the external event.
            Logger.LogDebug($"{nameof(SolveInPlaceProgressPartial)}.{nameof(CloseCommand_Execute)}");
            Close();
        }

        public SolveInPlaceProgressPartial(UIApplication uiapp, Autodesk.Revit.DB.Document _doc, string _lspecfile, List<Autodesk.Revit.DB.Element> _SelElems, bool _3D, bool _3D_Active, bool _3D_SelViews, bool _3D_Plans, List<ViewModel> _ViewPlans)
        {
            InitializeComponent();
            doc = _doc;
            lspecfile = _lspecfile;
            SelElems = _SelElems;
            ThreeD = _3D;
            ThreeDActiveView = _3D_Active;
            ThreeDSelViews = _3D_SelViews;
            ThreeDAndPlans = _3D_Plans;
            ViewPlans = _ViewPlans;
            // StartTime is taken at construction rather than at load, so any delay before the
            // window shows counts toward it.
            StartTime = DateTime.Now;
            IsSolving = true;
            DataContext = this;
        }

    }
    }
