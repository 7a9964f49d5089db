/*
 * Shows progress for batch solves over several Revit project files or for a dispatched lot job,
 * and starts the work through an external event. Three constructors set the mode. One takes an
 * explicit project file list with export and option flags. One takes a dispatch note whose job XML
 * supplies the file count. One takes a bare maximum with IsSolveJob false. MaxValue, CurrentValue,
 * Message and the timing and solving flags are dependency properties, and DataContext = this lets
 * the XAML bind to them. On load, solve jobs configure the handler according to the request type,
 * and the external event is raised in every mode. Closing detaches the window from the app and
 * disposes the event.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Threading;
using WinForms = System.Windows.Forms;
using GarbeRen.Revit.Helpers;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    public partial class SolveMultipleProjectsProgress : Window, ISolveProgress
    {
        /// <summary>
        /// Assigned by the caller; Window_Loaded only writes to it when IsSolveJob is true, but it
        /// is nulled on close in every mode.
        /// </summary>
        public SolveHandler m_Handler;
        /// <summary>
        /// Raised in Window_Loaded whatever the mode, so it must be set before the window loads,
        /// even for a window built with the max-only constructor.
        /// </summary>
        public ExternalEvent m_ExEvent;
        public string lspecfile;
        public List<Common.Models.OptSel> OptSels;
        public List<Common.Models.RevitProjectFile> SelProjectFiles;
        /// <summary>
        /// Selects which handler setup Window_Loaded performs; values other than
        /// SolveMultipleProjects and SolveLot leave the handler unconfigured, but the event is
        /// still raised.
        /// </summary>
        public SolveRequest SolveRequest;
        /// <summary>
        /// Only the dispatch-note constructor sets this, and the SolveLot branch reads its
        /// JobDirectory, so a SolveLot request needs that constructor.
        /// </summary>
        public Common.Models.DispatchNote DispatchNote;
        public bool ExportFBX;

        public bool ExportIFC;
        public bool ExportXray;
        public bool Mirror;
        public bool ExecRoutines;
        public bool CloudModel;

        // 'Solving member variables

        public static readonly DependencyProperty IsSolvingProperty = DependencyProperty.Register("IsSolving", typeof(bool), typeof(GarbeRen.Revit.Views.SolveMultipleProjectsProgress));

        /// <summary>
        /// Nothing in this class writes Message or CurrentValue; they change only when code holding
        /// a reference to the window sets them.
        /// </summary>
        public static readonly DependencyProperty MessageProperty = DependencyProperty.Register("Message", typeof(string), typeof(GarbeRen.Revit.Views.SolveMultipleProjectsProgress));

        /// <summary>
        /// Upper bound for progress, fixed at construction: the number of selected project files,
        /// the number of project files listed in the job XML, or the caller's max.
        /// </summary>
        public static readonly DependencyProperty MaxValueProperty = DependencyProperty.Register("MaxValue", typeof(int), typeof(GarbeRen.Revit.Views.SolveMultipleProjectsProgress));

        public static readonly DependencyProperty CurrentValueProperty = DependencyProperty.Register("CurrentValue", typeof(int), typeof(GarbeRen.Revit.Views.SolveMultipleProjectsProgress));

        public static readonly DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(GarbeRen.Revit.Views.SolveMultipleProjectsProgress));

        public static readonly DependencyProperty ElapsedTimeProperty = DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(GarbeRen.Revit.Views.SolveMultipleProjectsProgress));

        public static readonly DependencyProperty IsSolveJobProperty = DependencyProperty.Register("IsSolveJob", typeof(bool), typeof(GarbeRen.Revit.Views.SolveMultipleProjectsProgress));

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

        public string Message
        {
            get
            {
                return Conversions.ToString(GetValue(MessageProperty));
            }
            set
            {
                SetValue(MessageProperty, value);
            }
        }

        public int MaxValue
        {
            get
            {
                return Conversions.ToInteger(GetValue(MaxValueProperty));
            }
            set
            {
                SetValue(MaxValueProperty, value);
            }
        }

        public int CurrentValue
        {
            get
            {
                return Conversions.ToInteger(GetValue(CurrentValueProperty));
            }
            set
            {
                SetValue(CurrentValueProperty, value);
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
                // An unset ElapsedTime is null in the TimeSpan? property, so it reads as
                // TimeSpan.Zero here instead of throwing on the unboxing cast.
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

        public bool IsSolveJob
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsSolveJobProperty));
            }
            set
            {
                SetValue(IsSolveJobProperty, value);
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Handler setup runs only for solve jobs; a window from the max-only constructor has
            // IsSolveJob false and goes straight to raising the event.
            if (IsSolveJob == true)
            {
                if (SolveRequest == SolveRequest.SolveMultipleProjects)
                {
                    // The multiple-projects branch copies every batch option and export flag onto
                    // the handler, and the request is assigned after all of them.
                    m_Handler.SolveMultipleProjectsProgress = this;
                    m_Handler.lspecFile = lspecfile;
                    m_Handler.OptSels = OptSels;
                    m_Handler.SelProjectFiles = SelProjectFiles;
                    m_Handler.ExportFBX = ExportFBX;
                    m_Handler.ExportIFC = ExportIFC;
                    m_Handler.ExportXray = ExportXray;
                    m_Handler.Mirror = Mirror;
                    m_Handler.ExecRoutines = ExecRoutines;
                    m_Handler.CloudModel = CloudModel;
                    m_Handler.request = SolveRequest.SolveMultipleProjects;
                }
                else if (SolveRequest == SolveRequest.SolveLot)
                {
                    // For SolveLot the spec file path is fixed to garberen.xml in the dispatch job
                    // directory, which is the same file the constructor read to size MaxValue.
                    m_Handler.lspecFile = DispatchNote.JobDirectory.FullName + "\\garberen.xml";
                    // Besides the spec path, only the window, the request and the dispatch note
                    // are set; the handler's option and export fields are left untouched on this
                    // branch.
                    m_Handler.SolveMultipleProjectsProgress = this;
                    m_Handler.request = SolveRequest.SolveLot;
                    m_Handler.dn = DispatchNote;
                }
            }
            
            // Raise only queues the handler with Revit, which runs it after this method returns,
            // so the assignments above are complete by then.
            m_ExEvent.Raise();
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Clears the app's reference to this window, then disposes the external event and
            // drops it along with the handler.
            ExtApp.thisApp.SolveMultipleProjectsProgress = null;
            DataContext = null;
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
        }

        private void WakeUpInvoke()
        {
            Logger.LogDebug($"{nameof(SolveMultipleProjectsProgress)}.{nameof(WakeUpInvoke)}");

            Focus();
        }

        private delegate void WakeUpDelegate();

        /// <summary>
        /// Public way to bring the window to the front: it marshals Focus onto the progress bar's
        /// dispatcher with a blocking Invoke, so it can be called from another thread and returns
        /// once Focus has run.
        /// </summary>
        public void WakeUp()
        {
            Logger.LogDebug($"{nameof(SolveMultipleProjectsProgress)}.{nameof(WakeUp)}");
            pbar.Dispatcher.Invoke(new WakeUpDelegate(WakeUpInvoke), DispatcherPriority.Normal);
        }

        public SolveMultipleProjectsProgress(string _lspecfile, List<Common.Models.OptSel> _OptSels, List<Common.Models.RevitProjectFile> _SelProjectFiles, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, bool _CloudModel, SolveRequest _requestType)
        {
            InitializeComponent();
            lspecfile = _lspecfile;
            OptSels = _OptSels;
            SelProjectFiles = _SelProjectFiles;
            ExportFBX = _ExportFBX;
            ExportIFC = _ExportIFC;
            ExportXray = _ExportXray;
            Mirror = _Mirror;
            ExecRoutines = _ExecRoutines;
            StartTime = DateTime.Now;
            // The progress range equals the selected file count, so three selected project files
            // give MaxValue 3; a null list throws here.
            MaxValue = _SelProjectFiles.Count;
            SolveRequest = _requestType;
            CloudModel = _CloudModel;
            // Both flags start true, so Window_Loaded configures the handler for the chosen
            // request type.
            IsSolving = true;
            IsSolveJob = true;
            DataContext = this;
        }

        /// <summary>
        /// MaxValue comes from re-reading the job's garberen.xml, so a missing or unreadable file
        /// makes construction fail before the window shows.
        /// </summary>
        public SolveMultipleProjectsProgress(Common.Models.DispatchNote _dn, SolveRequest _requestType)
        {
            InitializeComponent();
            DispatchNote = _dn;
            SolveRequest = _requestType;
            // StartTime is stamped before the XML is read, so the time spent loading the file
            // counts as elapsed solve time.
            StartTime = DateTime.Now;
            IsSolving = true;
            MaxValue = Common.GarbeRenXml.GetRevitProjectFiles(DispatchNote.JobDirectory.FullName + "\\garberen.xml").Count;
            IsSolveJob = true;
            DataContext = this;
        }

        public SolveMultipleProjectsProgress(int max)
        {
            InitializeComponent();
            StartTime = DateTime.Now;
            IsSolving = true;
            // Marks a progress-only window: no project list, options or dispatch note are stored,
            // so the maximum and the start time are its only inputs.
            IsSolveJob = false;
            MaxValue = max;
            DataContext = this;
        }
    }
}
