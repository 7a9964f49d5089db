/*
 * Hands one solve request to a Revit external event handler and shows its state while the request
 * runs. The constructor stores the solve parameters, records the start time and marks the window
 * as solving. On load, the stored values are copied onto the handler and the external event is
 * raised. A preview solve is chosen when no solve file path is given, and a solve of the active
 * project otherwise. The close command stays disabled while IsSolving is true. When the window
 * closes, it detaches from the application object and disposes the external event.
 */
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Views
{
    using System;
    using System.Collections.Generic;
    using System.CodeDom.Compiler;
    using System.Resources;
    using System.Windows.Forms;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using Autodesk.Revit.DB;
    using GarbeRen.Common;
    using GarbeRen.Common.Models;
    using GarbeRen.Revit.Models;
    using GarbeRen.Revit;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    using Autodesk.Revit.UI;
    using GarbeRen.Common.Views;
    using GarbeRen.Revit.Helpers;
    using Logger = GarbeRen.Revit.Logger;

    [DesignerGenerated()]
    public partial class SolveProjectProgress : System.Windows.Window
    {
        /// <summary>
        /// Both the handler and the external event must be assigned by the creator before the
        /// window loads, because Window_Loaded uses them without null checks.
        /// </summary>
        public SolveHandler m_Handler;
        public ExternalEvent m_ExEvent;
        public string lspecfile;
        public string SolveFilePath;
        public List<OptSel> OptSels;
        public bool ExportFBX;
        public bool ExportIFC;
        public bool ExportXray;
        public bool Mirror;
        public bool ExecRoutines;
        /// <summary>
        /// Only the preview request forwards ScopeBoxOpts. The export flags, SolveFilePath and
        /// CloudModel are forwarded only by the active-project request.
        /// </summary>
        public List<ScopeBoxOpt>? ScopeBoxOpts;
        public bool SolveInPlace;
        public bool CloudModel;

        public static readonly DependencyProperty IsSolvingProperty = DependencyProperty.Register("IsSolving", typeof(bool), typeof(SolveProjectProgress));
        public static readonly DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(SolveProjectProgress));
        public static readonly DependencyProperty ElapsedTimeProperty = DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(SolveProjectProgress));

        public bool IsSolving
        {
            get => (bool)GetValue(IsSolvingProperty);
            set => SetValue(IsSolvingProperty, value);
        }
    
        public DateTime StartTime
        {
            // Stored as a nullable DateTime and converted back through Conversions.ToDate. The
            // constructor sets it to DateTime.Now.
            get => Conversions.ToDate(GetValue(StartTimeProperty));
            set => SetValue(StartTimeProperty, value);
        }
    
        public TimeSpan ElapsedTime
        {
            // Returns a zero TimeSpan while the value has not been set.
            get => (TimeSpan)(GetValue(ElapsedTimeProperty) ?? new TimeSpan());
            set => SetValue(ElapsedTimeProperty, value);
        }

        private void Window_Loaded(object? sender, RoutedEventArgs e)
        {
            // A null or empty SolveFilePath selects the preview request, which sends no export
            // flags, path or cloud flag.
            if (String.IsNullOrEmpty(SolveFilePath))
            {
                m_Handler.SolveProjectProgress = this;
                m_Handler.request = SolveRequest.PreviewSolve;
                m_Handler.lspecFile = lspecfile; 
                m_Handler.OptSels = OptSels;
                m_Handler.Mirror = Mirror;
                m_Handler.ExecRoutines = ExecRoutines;
                m_Handler.ScopeBoxOpts = ScopeBoxOpts; 
                m_ExEvent.Raise();
            }
            else             
            {
                // The active-project request does not pass ScopeBoxOpts, so the handler keeps
                // whatever value it already had.
                m_Handler.SolveProjectProgress = this;
                m_Handler.request = SolveRequest.SolveActiveProject;
                m_Handler.lspecFile = lspecfile;
                m_Handler.SolveFilePath = SolveFilePath;
                m_Handler.OptSels = OptSels;
                m_Handler.ExportFBX = ExportFBX;
                m_Handler.ExportIFC = ExportIFC;
                m_Handler.ExportXray = ExportXray;
                m_Handler.Mirror = Mirror;
                m_Handler.ExecRoutines = ExecRoutines;
                m_Handler.CloudModel = CloudModel;
                m_ExEvent.Raise();
            }
        }

        /// <summary>
        /// Occurs after the window has been closed.
        /// </summary>
        private void Window_Closed(object? sender, EventArgs e)
        {
            // Clears the application's reference first so this closed window is no longer
            // reachable through it.
            ExtApp.thisApp.SolveProjectProgress = null;

            DataContext = null;

            // Disposing and nulling the event and handler releases them, so this window cannot
            // raise another request.
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
        }

        public SolveProjectProgress(string _lspecfile, string _SolveFilePath, List<OptSel> _OptSels, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, List<ScopeBoxOpt>? _ScopeBoxOpts = null)
        {
            this.InitializeComponent();

            lspecfile = _lspecfile;
            SolveFilePath = _SolveFilePath;
            OptSels = _OptSels;
            ExportFBX = _ExportFBX;
            ExportIFC = _ExportIFC;
            ExportXray = _ExportXray;
            Mirror = _Mirror;
            ExecRoutines = _ExecRoutines;
            ScopeBoxOpts = _ScopeBoxOpts;
            StartTime = DateTime.Now;
            // The window starts in the solving state, which keeps CloseCommand disabled until
            // IsSolving is set to false.
            IsSolving = true;
            DataContext = this;        
        }
        public SolveProjectProgress(string _lspecfile, string _SolveFilePath, List<OptSel> _OptSels, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, string _CloudModel, List<ScopeBoxOpt> _ScopeBoxOpts = null)
            : this(_lspecfile, _SolveFilePath, _OptSels, _ExportFBX, _ExportIFC, _ExportXray, _Mirror, _ExecRoutines, _ScopeBoxOpts)
        {
            // The cloud flag arrives as a string and is converted with Conversions.ToBoolean, so
            // "True" gives true. The first constructor leaves CloudModel false.
            CloudModel = Conversions.ToBoolean(_CloudModel);
        }

        /// <summary>
        /// A new RelayCommand is built on each read. Its CanExecute simply mirrors !IsSolving.
        /// </summary>
        public ICommand CloseCommand => new RelayCommand(o => CloseCommand_Execute(), o => CloseCommand_CanExecute());
        private bool CloseCommand_CanExecute()
        {
            if (IsSolving)
                return false;

            return true;
        }
        private void CloseCommand_Execute()
        {
            Logger.LogDebug($"{nameof(SolveProjectProgress)}.{nameof(CloseCommand_Execute)}");
            Close();
        }
    }
}
