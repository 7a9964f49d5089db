/*
 * Shows progress for a reverse solve that runs through a Revit external event. The constructor
 * stores the document and reads the lspec path from it. It also stamps the start time and marks
 * the window as solving. On load, the window hands itself, the request kind and that path to the
 * shared handler, then raises the event so Revit runs the handler later. The close command is
 * blocked while IsSolving is true, and closing disposes the event and drops the app-level and
 * handler references.
 */
using System;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    [Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public partial class ReverseSolveInPlaceProgress : System.Windows.Window
    {
        /// <summary>
        /// Assigned by the caller, not the constructor. Both this field and m_ExEvent must be set
        /// before the window loads, because Window_Loaded dereferences them.
        /// </summary>
        public GarbeRen.Revit.Models.SolveHandler m_Handler;
        public Autodesk.Revit.UI.ExternalEvent m_ExEvent;
        public Autodesk.Revit.DB.Document doc;
        public string lspecfile;
        public string SolveFilePath;
        public System.Collections.Generic.List<GarbeRen.Common.Models.OptSel> OptSels;
        public bool TwoDAndThreeD;
        public bool ThreeD;
        public bool TwoD;
        public bool Mirror;
        public bool ExecRoutines;
        public System.Collections.Generic.List<GarbeRen.Revit.Models.ScopeBoxOpt> ScopeBoxOpts;
        public bool SolveInPlace;
        /// <summary>
        /// Registered without metadata, so each property starts at its type's default: false for
        /// IsSolving and null for the two nullable ones.
        /// </summary>
        public static readonly System.Windows.DependencyProperty IsSolvingProperty = System.Windows.DependencyProperty.Register("IsSolving", typeof(System.Boolean), typeof(GarbeRen.Revit.Views.ReverseSolveInPlaceProgress));
        public static readonly System.Windows.DependencyProperty StartTimeProperty = System.Windows.DependencyProperty.Register("StartTime", typeof(System.Nullable<System.DateTime>), typeof(GarbeRen.Revit.Views.ReverseSolveInPlaceProgress));
        public static readonly System.Windows.DependencyProperty ElapsedTimeProperty = System.Windows.DependencyProperty.Register("ElapsedTime", typeof(System.Nullable<System.TimeSpan>), typeof(GarbeRen.Revit.Views.ReverseSolveInPlaceProgress));

        public bool IsSolving
        {
            get
            {
                return Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(this.GetValue(IsSolvingProperty));
            }

            set
            {
                this.SetValue(IsSolvingProperty, value);
            }
        }

        public DateTime StartTime
        {
            get
            {
                return Microsoft.VisualBasic.CompilerServices.Conversions.ToDate(this.GetValue(StartTimeProperty));
            }

            set
            {
                this.SetValue(StartTimeProperty, value);
            }
        }

        public TimeSpan ElapsedTime
        {
            get
            {
                var val = this.GetValue(ElapsedTimeProperty);
                // An unset or cleared value comes back as a zero-length TimeSpan instead of
                // failing the unboxing cast.
                return val is null ? new System.TimeSpan() : (System.TimeSpan)val;
            }

            set
            {
                this.SetValue(ElapsedTimeProperty, value);
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // All three handler fields are filled before Raise, so they are already in place when
            // Revit later runs the handler.
            m_Handler.ReverseSolveInPlaceProgress = this;
            m_Handler.request = SolveRequest.ReverseSolve;
            m_Handler.lspecFile = lspecfile;
            m_ExEvent.Raise();
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // The app reference is cleared first, then the event is disposed and both references
            // are nulled, so the closed window no longer holds the handler.
            ExtApp.thisApp.SolveInPlaceProgress = null;
            // Detach DataContext
            this.DataContext = null;
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
        }

        public ICommand CloseCommand
        {
            get
            {
                // A new RelayCommand is built on every read of this property.
                return new RelayCommand(a => this.CloseCommand_Execute(), a => this.CloseCommand_CanExecute());
            }
        }

        private bool CloseCommand_CanExecute()
        {
            // The constructor sets IsSolving to true, so the close command stays disabled until
            // IsSolving is cleared.
            if (this.IsSolving)
                return false;
            return true;
        }

        private void CloseCommand_Execute()
        {
            Logger.LogDebug($"{nameof(ReverseSolveInPlaceProgress)}.{nameof(CloseCommand_Execute)}");
            this.Close();
        }

        public ReverseSolveInPlaceProgress(UIApplication uiapp, Document _doc)
        {
            this.InitializeComponent();
            doc = _doc;
            lspecfile = GarbeRenDefaults.GetGarbeRenXML(_doc);
            StartTime = Microsoft.VisualBasic.DateAndTime.Now;
            IsSolving = true;
            // Set last, so bindings to this window read the start time and solving flag assigned
            // above.
            this.DataContext = this;
        }
    }
}
