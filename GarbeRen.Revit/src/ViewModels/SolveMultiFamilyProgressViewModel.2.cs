/*
 * Drives a progress display for a multi-family solve run in Revit, with its progress state held in
 * WPF dependency properties the view can bind to. One constructor stores the units, general info,
 * request type and optional earlier solve data and marks the run as a solve job; the other sets
 * only a maximum count. Each constructor creates a SolveHandler and an ExternalEvent that wraps
 * it. OnLoaded copies the stored inputs and this view model onto the handler and raises the event,
 * so Revit runs the handler later in its API context. OnClosed clears the application-wide
 * reference and disposes the event, and WakeUp raises WakeUpRequested.
 */
using System;
using System.Collections.Generic;
using System.Reflection.Emit;
using System.Runtime;
using System.Windows;
using Autodesk.Windows;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic;
using static GarbeRen.Revit.ExtApp;
using MessageBox = System.Windows.MessageBox;
namespace GarbeRen.Revit.ViewModels
{
    public class SolveMultiFamilyProgressViewModel : DependencyObject, ISolveProgress
    {
        public SolveHandler m_Handler;
        /// <summary>
        /// Wraps m_Handler and is created in each constructor; OnLoaded raises it and OnClosed
        /// disposes it, so OnLoaded has to come first.
        /// </summary>
        public Autodesk.Revit.UI.ExternalEvent m_ExEvent;

        /// <summary>
        /// Raised only by WakeUp, with empty event args.
        /// </summary>
        public event EventHandler? WakeUpRequested;

        /// <summary>
        /// Sets MaxValue from the unit count, so 5 units give a range of 0 to 5 with CurrentValue
        /// starting at its default 0; units must not be null, because Count is read here.
        /// </summary>
        public SolveMultiFamilyProgressViewModel(Autodesk.Revit.UI.UIApplication uiApp, List<UnitTabViewModel> units, GeneralTabViewModel generalInfo, SolveRequest requestType, MultiFamilySolveData? originalData = null)
        {
            m_Handler = new SolveHandler();
            m_ExEvent = Autodesk.Revit.UI.ExternalEvent.Create(m_Handler);
            Units = units;
            GeneralInfo = generalInfo;
            SolveRequest = requestType;
            m_OriginalSolveData = originalData;
            // The start time is taken when the view model is built, not when OnLoaded raises the
            // event.
            StartTime = DateAndTime.Now;
            MaxValue = units.Count;
            IsSolving = true;
            IsSolveJob = true;
        }
        /// <summary>
        /// Set only by the solve-job constructor; it stays null when that argument is omitted and
        /// always in the count-only constructor.
        /// </summary>
        readonly MultiFamilySolveData? m_OriginalSolveData;

        /// <summary>
        /// Declared non-nullable, but it returns null whenever m_OriginalSolveData was not
        /// supplied.
        /// </summary>
        public MultiFamilySolveData OriginalSolveData
        {
            get { return m_OriginalSolveData; }
        }

        /// <summary>
        /// Leaves Units, GeneralInfo and SolveRequest at their defaults, so OnLoaded would pass
        /// nulls and the default request to the handler.
        /// </summary>
        public SolveMultiFamilyProgressViewModel(int max)
        {
            m_Handler = new SolveHandler();
            m_ExEvent = Autodesk.Revit.UI.ExternalEvent.Create(m_Handler);
            StartTime = DateAndTime.Now;
            IsSolving = true;
            IsSolveJob = false;
            MaxValue = max;
        }
        /// <summary>
        /// All handler fields are assigned before Raise so that they are in place when Revit later
        /// calls the handler.
        /// </summary>
        public void OnLoaded()
        {
            m_Handler.Units = Units;
            m_Handler.GeneralInfo = GeneralInfo;
            m_Handler.SolveMultiFamilyProgress = this;
            m_Handler.request = SolveRequest;
            m_Handler.OriginalSolveData = OriginalSolveData;

            m_ExEvent.Raise();
        }
        public void OnClosed()
        {
            // Clears the reference held on the ExtApp instance imported through the static using.
            thisApp.SolveMultiFamilyProgress = null;
            m_ExEvent.Dispose();
        }

        /// <summary>
        /// None of these registrations supply metadata, so they start at type defaults: false, 0,
        /// null string, and null for the nullable DateTime and TimeSpan.
        /// </summary>
        public static readonly DependencyProperty IsSolvingProperty =
            DependencyProperty.Register("IsSolving", typeof(bool), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty IsAssemblingProperty =
            DependencyProperty.Register("IsAssembling", typeof(bool), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty MessageProperty =
            DependencyProperty.Register("Message", typeof(string), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty MaxValueProperty =
            DependencyProperty.Register("MaxValue", typeof(int), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty CurrentValueProperty =
            DependencyProperty.Register("CurrentValue", typeof(int), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty StartTimeProperty =
            DependencyProperty.Register("StartTime", typeof(DateTime?), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty ElapsedTimeProperty =
            DependencyProperty.Register("ElapsedTime", typeof(TimeSpan?), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty IsSolveJobProperty =
            DependencyProperty.Register("IsSolveJob", typeof(bool), typeof(SolveMultiFamilyProgressViewModel));
        public bool IsSolving
        {
            get { return (bool)GetValue(IsSolvingProperty); }
            set { SetValue(IsSolvingProperty, value); }
        }
        public bool IsAssembling
        {
            get { return (bool)GetValue(IsAssemblingProperty); }
            set { SetValue(IsAssemblingProperty, value); }
        }
        public string Message
        {
            get { return (string)GetValue(MessageProperty); }
            set { SetValue(MessageProperty, value); }
        }
        public int MaxValue
        {
            get { return (int)GetValue(MaxValueProperty); }
            set { SetValue(MaxValueProperty, value); }
        }
        public int CurrentValue
        {
            get { return (int)GetValue(CurrentValueProperty); }
            set { SetValue(CurrentValueProperty, value); }
        }
        public DateTime StartTime
        {
            // Returns default(DateTime) when the stored value is null, which is the registered
            // default before the constructor sets it.
            get { return (DateTime)(GetValue(StartTimeProperty) ?? new DateTime()); }
            set { SetValue(StartTimeProperty, value); }
        }
        public TimeSpan ElapsedTime
        {
            // Nothing in this class sets ElapsedTime, so it reads as TimeSpan.Zero unless another
            // caller writes it.
            get { return (TimeSpan)(GetValue(ElapsedTimeProperty) ?? new TimeSpan()); }
            set { SetValue(ElapsedTimeProperty, value); }
        }
        public bool IsSolveJob
        {
            get { return (bool)GetValue(IsSolveJobProperty); }
            set { SetValue(IsSolveJobProperty, value); }
        }

        /// <summary>
        /// SolveRequest, Units and GeneralInfo are plain fields with no change notification, so
        /// bindings will not see later changes to them.
        /// </summary>
        private SolveRequest _SolveRequest;

        public SolveRequest SolveRequest
        {
            get { return _SolveRequest; }
            set { _SolveRequest = value; }
        }

        private List<UnitTabViewModel> _Units;

        public List<UnitTabViewModel> Units
        {
            get { return _Units; }
            set { _Units = value; }
        }

        private GeneralTabViewModel _GeneralInfo;

        public GeneralTabViewModel GeneralInfo
        {
            get { return _GeneralInfo; }
            set { _GeneralInfo = value; }
        }

        #region wake up request

        public void WakeUp()
        {
            // Logs the call before raising the event; if no handler is attached, the raise does
            // nothing.
            string methodNameInfo = nameof(SolveMultiFamilyProgressViewModel) + "." + nameof(WakeUp);
            Logger.LogDebug(methodNameInfo,null);
            WakeUpRequested?.Invoke(this, EventArgs.Empty);
        }

        #endregion wake up request
    }
}
