/*
 * A WPF progress window for a reverse solve run through a Revit external event. The constructor
 * records the document, reads the spec file path for it, stamps the start time, sets IsSolving and
 * binds the window to itself. Window_Loaded then fills the handler's request fields and raises the
 * event, so the caller must assign m_Handler and m_ExEvent before the window loads. The close
 * command stays disabled while IsSolving is true. Closing clears an application-level progress
 * reference, then disposes the event and drops the handler.
 */
using System;
using System.Collections.Generic;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using System.Runtime.CompilerServices;
using System.Windows.Interop;
using Autodesk.Revit.UI;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic;


namespace GarbeRen.Revit.Views
{
    public partial class ReverseSolveInPlaceProgress : System.Windows.Window
    {
        //Handler declaration
        public SolveHandler m_Handler;
        /// <summary>
        /// Set by the caller before the window loads. Window_Loaded raises it and Window_Closed
        /// disposes it, with no null checks in either.
        /// </summary>
        public Autodesk.Revit.UI.ExternalEvent m_ExEvent;
        public Document doc;
        public string lspecfile;

        public string SolveFilePath;
        public List<OptSel> OptSels;
         public bool TwoDAndThreeD;
        public bool ThreeD;
        public bool TwoD;
        public bool Mirror;
        public bool ExecRoutines;
        public List<ScopeBoxOpt> ScopeBoxOpts;
        public bool SolveInPlace;
        /// <summary>
        /// Starts true in the constructor, and nothing in this class sets it back to false.
        /// </summary>
        public bool IsSolving
        {
            get => (bool)GetValue(IsSolvingProperty);
            set => SetValue(IsSolvingProperty, value);
        }
        public System.DateTime StartTime
        {
            // The property is registered as a nullable DateTime with no default metadata, so it
            // starts as null. The ?? turns that into default(DateTime) rather than failing the
            // unboxing cast.
            get => (System.DateTime)(GetValue(StartTimeProperty) ?? default(System.DateTime));
            set => SetValue(StartTimeProperty, value);
        }
        public System.TimeSpan ElapsedTime
        {
            get => (System.TimeSpan)(GetValue(ElapsedTimeProperty) ?? default(System.TimeSpan));
            set => SetValue(ElapsedTimeProperty, value);
        }
        public static readonly DependencyProperty IsSolvingProperty = DependencyProperty.Register("IsSolving",
            typeof(bool), typeof(ReverseSolveInPlaceProgress));
        public static readonly DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime",
            typeof(System.DateTime?), typeof(ReverseSolveInPlaceProgress));
        public static readonly DependencyProperty ElapsedTimeProperty = DependencyProperty.Register("ElapsedTime",
            typeof(System.TimeSpan?), typeof(ReverseSolveInPlaceProgress));

        /// <summary>
        /// All request fields are written before Raise, because the handler reads them when Revit
        /// runs the event.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            m_Handler.ReverseSolveInPlaceProgress = this;
            m_Handler.request = SolveRequest.ReverseSolve;

            m_Handler.lspecFile = lspecfile;

            m_ExEvent.Raise();
        }

        private void Window_Closed(object sender, System.EventArgs e)
        {
            // Clears the application's reference first, so it no longer points at this closed
            // window.
            ExtApp.thisApp.SolveInPlaceProgress = null;
            DataContext = null;
            // The event is disposed and both references are nulled, so this window cannot raise
            // the event again after it closes.
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
        }

        /// <summary>
        /// A new RelayCommand is built on each read, and its can-execute check delegates to
        /// IsSolving.
        /// </summary>
        public System.Windows.Input.ICommand CloseCommand => new RelayCommand(a => CloseCommand_Execute(), o => CloseCommand_CanExecute());
        private bool CloseCommand_CanExecute()
        {
            // Blocks closing while a solve is still running.
            if (IsSolving) return false;

            return true;
        }
        private void CloseCommand_Execute()
        {
            Logger.LogDebug($"{nameof(ReverseSolveInPlaceProgress)}." + $"{nameof(CloseCommand_Execute)}");
            Close();
        }

        public ReverseSolveInPlaceProgress(UIApplication uiapp, Document _doc)
        {
            InitializeComponent();
            doc = _doc;
            // The spec file path is fixed when the window is built and passed to the handler on
            // load.
            lspecfile = GarbeRenDefaults.GetGarbeRenXML(_doc);

            StartTime = System.DateTime.Now;
            IsSolving = true;

            // Bindings in the window's markup resolve against this window's own properties and
            // commands.
            DataContext = this;
        }
    }
}
