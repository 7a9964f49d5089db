#pragma warning disable CS1591
#pragma warning disable CS0108
#pragma warning disable CS0114
#pragma warning disable CS8036
#pragma warning disable CS8607
using System;
using System.Windows;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    public class SolveProjectProgress : System.Windows.Window, System.Windows.Markup.IComponentConnector
    {

        public SolveHandler m_Handler = null;
        public Autodesk.Revit.UI.ExternalEvent m_ExEvent = null;
        public string lspecfile;
        public string SolveFilePath;

        public System.Collections.Generic.List<GarbeRen.Common.Models.OptSel> OptSels;
        public bool ExportFBX;
        public bool ExportIFC;
        public bool ExportXray;
        public bool Mirror;
        public bool ExecRoutines;
        public System.Collections.Generic.List<GarbeRen.Revit.Models.ScopeBoxOpt> ScopeBoxOpts;
        public bool SolveInPlace;
        public bool CloudModel;
        private bool _contentLoaded;
        public static readonly DependencyProperty IsSolvingProperty = DependencyProperty.Register("IsSolving", typeof(bool), typeof(SolveProjectProgress));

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

        public static readonly DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(SolveProjectProgress));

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

        public static readonly DependencyProperty ElapsedTimeProperty = DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(SolveProjectProgress));

        public TimeSpan ElapsedTime
        {
            get
            {
                object o = GetValue(ElapsedTimeProperty);
                return o is null ? default(TimeSpan) : (TimeSpan)o;
            }
            set
            {
                SetValue(ElapsedTimeProperty, value);
            }
        }

        private void Window_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            if (string.IsNullOrEmpty(SolveFilePath))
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

        private void Window_Closed(object sender, EventArgs e)
        {
            ExtApp.thisApp.SolveProjectProgress = null;
            DataContext = null;

            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
        }

        public System.Windows.Input.ICommand CloseCommand
        {
            get
            {
                return new GarbeRen.Revit.Helpers.RelayCommand(a0 => CloseCommand_Execute(), a0 => CloseCommand_CanExecute());
            }
        }

        private bool CloseCommand_CanExecute()
        {
            if (IsSolving)
                return false;
            else
            {
                return true;
            }
        }

        private void CloseCommand_Execute()
        {
            Logger.LogDebug(string.Format("{0}.{1}", "SolveProjectProgress", "CloseCommand_Execute"));
            Close();
        }

        public SolveProjectProgress(string _lspecfile, string _SolveFilePath, System.Collections.Generic.List<GarbeRen.Common.Models.OptSel> _OptSels, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, System.Collections.Generic.List<GarbeRen.Revit.Models.ScopeBoxOpt> _ScopeBoxOpts = null)
        {
            InitializeComponent();
            lspecfile = _lspecfile;
            SolveFilePath = _SolveFilePath;
            OptSels = _OptSels;
            ExportFBX = _ExportFBX;
            ExportIFC = _ExportIFC;
            ExportXray = _ExportXray;
            Mirror = _Mirror;
            ExecRoutines = _ExecRoutines;
            ScopeBoxOpts = _ScopeBoxOpts;
            StartTime = DateAndTime.Now;
            IsSolving = true;
            DataContext = this;
        }

        public SolveProjectProgress(string _lspecfile, string _SolveFilePath, System.Collections.Generic.List<GarbeRen.Common.Models.OptSel> _OptSels, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, string _CloudModel, System.Collections.Generic.List<GarbeRen.Revit.Models.ScopeBoxOpt> _ScopeBoxOpts = null) : this(_lspecfile, _SolveFilePath, _OptSels, _ExportFBX, _ExportIFC, _ExportXray, _Mirror, _ExecRoutines, _ScopeBoxOpts)
        {
            CloudModel = Conversions.ToBoolean(_CloudModel);
        }

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
        public void InitializeComponent()
        {
            if (_contentLoaded)
            {
                return;
            }

            _contentLoaded = true;
            var resourceLocater = new System.Uri("/GarbeRen.Revit;V27.1.0.0;component/views/solveprojectprogress.xaml", System.UriKind.Relative);
            System.Windows.Application.LoadComponent(this, resourceLocater);
        }

        /// <summary>
        /// Connect
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public void Connect(int connectionId, object target) 
        {
            if (connectionId == 1)
            {
                var sender = ((SolveProjectProgress)(target));
                sender.Loaded += new System.Windows.RoutedEventHandler(this.Window_Loaded);
                sender.Closed += new System.EventHandler(this.Window_Closed);
                return;
            }

            this._contentLoaded = true;
        }
    }
}
