/*
 * Shows progress while a batch of Revit project files is solved, driving the work through an
 * external event. There are three constructors: one takes an explicit list of project files with
 * option and export settings, one takes a dispatched job described by a DispatchNote, and one only
 * sets a maximum for a plain counter. Message, MaxValue and CurrentValue are dependency
 * properties, so bound controls follow their updates. On load, a solve job hands its settings and
 * a reference to this window to the shared SolveHandler before the event is raised. m_Handler and
 * m_ExEvent must be assigned by the caller beforehand under every constructor.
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
public partial class SolveMultipleProjectsProgress : Window, ISolveProgress
{
    public static readonly DependencyProperty IsSolvingProperty = DependencyProperty.Register("IsSolving", typeof(bool), typeof(SolveMultipleProjectsProgress));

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

    public static readonly DependencyProperty MessageProperty = DependencyProperty.Register("Message", typeof(string), typeof(SolveMultipleProjectsProgress));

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

    /// <summary>
    /// Upper bound of the progress count. The file-list constructor sets it to the number of
    /// selected projects, so five files give a maximum of 5.
    /// </summary>
    public static readonly DependencyProperty MaxValueProperty = DependencyProperty.Register("MaxValue", typeof(int), typeof(SolveMultipleProjectsProgress));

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

    /// <summary>
    /// Nothing in this class changes it, so it starts at 0, the int default.
    /// </summary>
    public static readonly DependencyProperty CurrentValueProperty = DependencyProperty.Register("CurrentValue", typeof(int), typeof(SolveMultipleProjectsProgress));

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

    public static readonly DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(SolveMultipleProjectsProgress));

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

    public static readonly DependencyProperty ElapsedTimeProperty = DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(SolveMultipleProjectsProgress));

    public TimeSpan ElapsedTime
    {
        get
        {
            object value = GetValue(ElapsedTimeProperty);
            TimeSpan result;
            // The property is registered as nullable with no default, so it is null until first
            // set. Null is returned as a zero TimeSpan rather than unboxed, which would throw.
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

    public string lspecfile;

    public List<OptSel> OptSels;

    public List<RevitProjectFile> SelProjectFiles;

    /// <summary>
    /// The field has the same name as its enum type. In expressions such as SolveRequest.SolveLot,
    /// C# resolves the member access to the enum value, so comparisons against the field still
    /// work.
    /// </summary>
    public SolveRequest SolveRequest;

    public DispatchNote DispatchNote;

    public bool ExportFBX;

    public bool ExportIFC;

    public bool ExportXray;

    public bool Mirror;

    public bool ExecRoutines;

    public bool CloudModel;

    /// <summary>
    /// Only the counter-only constructor sets this to false. It decides whether Window_Loaded
    /// configures the handler before raising the event.
    /// </summary>
    public static readonly DependencyProperty IsSolveJobProperty = DependencyProperty.Register("IsSolveJob", typeof(bool), typeof(SolveMultipleProjectsProgress));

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

    /// <summary>
    /// The request type picks what the handler receives. For multiple projects it gets the spec
    /// file, options, files and export flags; for a lot it gets just the dispatch note and its job
    /// spec path. Any other request type leaves the handler untouched.
    /// </summary>
    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        if (IsSolveJob == true)
        {
            if (SolveRequest == SolveRequest.SolveMultipleProjects)
            {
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
                // A dispatched lot reads garberen.xml from the job directory, the same path the
                // dispatch constructor counts project files from. The option and export settings
                // are not passed in this branch.
                m_Handler.lspecFile = DispatchNote.JobDirectory.FullName + "\\garberen.xml";
                m_Handler.SolveMultipleProjectsProgress = this;
                m_Handler.request = SolveRequest.SolveLot;
                m_Handler.dn = DispatchNote;
            }
        }
        // Raised in every case, including counter-only windows whose handler was not configured
        // here. In that case the handler runs with whatever settings it already holds.
        m_ExEvent.Raise();
    }

    /// <summary>
    /// Clears the application's pointer to this window, disposes the external event and drops the
    /// handler reference once the window closes.
    /// </summary>
    private void Window_Closed(object sender, EventArgs e)
    {
        ExtApp.thisApp.SolveMultipleProjectsProgress = null;
        DataContext = null;
        m_ExEvent.Dispose();
        m_ExEvent = null;
        m_Handler = null;
    }

    public SolveMultipleProjectsProgress(string _lspecfile, List<OptSel> _OptSels, List<RevitProjectFile> _SelProjectFiles, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, bool _CloudModel, SolveRequest _requestType)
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
        StartTime = DateAndTime.Now;
        // Progress runs from 0 up to the number of selected files. A null list throws here, before
        // the window is ever shown.
        MaxValue = _SelProjectFiles.Count;
        SolveRequest = _requestType;
        CloudModel = _CloudModel;
        IsSolving = true;
        IsSolveJob = true;
        DataContext = this;
    }

    public SolveMultipleProjectsProgress(DispatchNote _dn, SolveRequest _requestType)
    {
        InitializeComponent();
        DispatchNote = _dn;
        SolveRequest = _requestType;
        StartTime = DateAndTime.Now;
        IsSolving = true;
        // The job's garberen.xml is read at construction just to size the progress bar, before the
        // window is shown. The path is built with a backslash separator.
        MaxValue = GarbeRen.Common.GarbeRenXml.GetRevitProjectFiles(DispatchNote.JobDirectory.FullName + "\\garberen.xml").Count;
        IsSolveJob = true;
        DataContext = this;
    }

    /// <summary>
    /// Counter-only mode stores no job settings and sets IsSolveJob to false, so Window_Loaded
    /// skips handler setup and only raises the event.
    /// </summary>
    public SolveMultipleProjectsProgress(int max)
    {
        InitializeComponent();
        StartTime = DateAndTime.Now;
        IsSolving = true;
        IsSolveJob = false;
        MaxValue = max;
        DataContext = this;
    }

    private delegate void WakeUpDelegate();

    private void WakeUpInvoke()
    {
        Logger.LogDebug(nameof(SolveMultipleProjectsProgress) + "." + nameof(WakeUpInvoke));
        Focus();
    }

    /// <summary>
    /// Safe to call from another thread. The focus request is queued on the progress bar's
    /// dispatcher at Background priority, and the caller waits until it has run.
    /// </summary>
    public void WakeUp()
    {
        Logger.LogDebug(nameof(SolveMultipleProjectsProgress) + "." + nameof(WakeUp));
        pbar.Dispatcher.Invoke(new WakeUpDelegate(WakeUpInvoke), System.Windows.Threading.DispatcherPriority.Background);
    }
}
