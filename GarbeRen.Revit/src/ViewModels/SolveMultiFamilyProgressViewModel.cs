/*
 * Drives a progress window for a solve run inside Revit. Each constructor creates a SolveHandler
 * and wraps it in a Revit ExternalEvent. The solve-job constructor also stores the units, general
 * info, request and optional earlier solve data, and sets the bar maximum to the unit count. When
 * the view loads, OnLoaded copies that state and this view model into the handler and raises the
 * event, so the handler runs later in Revit's API context. The WPF dependency properties hold what
 * the window binds to, and OnClosed clears the application's reference to this view model and
 * releases the event.
 */
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;

namespace GarbeRen.Revit.ViewModels
{
    public class SolveMultiFamilyProgressViewModel : DependencyObject, Helpers.ISolveProgress
    {
        /// <summary>
        /// Handler run by m_ExEvent; it gets its inputs only through the fields OnLoaded assigns,
        /// so they have to be filled before Raise is called.
        /// </summary>
        public SolveHandler m_Handler;
        public ExternalEvent m_ExEvent;
        
        /// <summary>
        /// Solve-job constructor: MaxValue becomes the unit count, for example 4 units give a bar
        /// from 0 to 4, and IsSolveJob is true; originalData may be null and is passed on as given.
        /// </summary>
        public SolveMultiFamilyProgressViewModel(UIApplication uiApp, List<UnitTabViewModel> units, GeneralTabViewModel generalInfo, SolveRequest requestType, MultiFamilySolveData originalData = null)
        {
            m_Handler = new SolveHandler();
            // The event is created once per view model and kept, so OnLoaded can raise it and
            // OnClosed can dispose it.
            m_ExEvent = ExternalEvent.Create(m_Handler);
            
            this.Units = units;
            this.GeneralInfo = generalInfo;
            this.SolveRequest = requestType;
            this.m_OriginalSolveData = originalData;

            // Both constructors record the creation time as StartTime.
            this.StartTime = System.DateTime.Now;
            this.MaxValue = units.Count;
            this.IsSolving = true;
            this.IsSolveJob = true;
        }

        /// <summary>
        /// Progress-only constructor with an explicit maximum: IsSolveJob is false, and Units,
        /// GeneralInfo, SolveRequest and the original data are not set, so they stay null.
        /// </summary>
        public SolveMultiFamilyProgressViewModel(int max)
        {
            m_Handler = new SolveHandler();
            m_ExEvent = ExternalEvent.Create(m_Handler);


            this.StartTime = System.DateTime.Now;
            this.IsSolving = true;
            this.IsSolveJob = false;

            this.MaxValue = max;
        }

        // Expose original solve data for reuse
        public MultiFamilySolveData OriginalSolveData => m_OriginalSolveData;

        /// <summary>
        /// Hands the stored inputs and this view model to the handler, then calls Raise, which
        /// queues the handler to run when Revit is idle rather than running it now; the assignments
        /// must come before Raise because the handler reads them when it executes.
        /// </summary>
        public void OnLoaded()
        {
            m_Handler.Units = this.Units;
            m_Handler.GeneralInfo = this.GeneralInfo;
            m_Handler.SolveMultiFamilyProgress = this;
            m_Handler.request = this.SolveRequest;

            m_Handler.OriginalSolveData = OriginalSolveData;

            m_ExEvent.Raise();
        }

        public void OnClosed() 
        { 
            // Clears the application-wide reference first, then disposes the external event.
            ExtApp.thisApp.SolveMultiFamilyProgress = null;

            this.m_ExEvent.Dispose();
        }

        #region Request
        private SolveRequest _SolveRequest = null;
        private readonly MultiFamilySolveData m_OriginalSolveData;

        #endregion
        #region Units

        private List<UnitTabViewModel> _Units = null;
        private GeneralTabViewModel _GeneralInfo = null;

        #endregion
        
        #region Event - Wake Up UI when blocked in the Revit context

        /// <summary>
        /// Backing delegate for WakeUpRequested, hidden from the debugger and changed only through
        /// the lock-free add and remove accessors below.
        /// </summary>
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private System.EventHandler WakeUpRequestedEvent;

        public event System.EventHandler WakeUpRequested
        {
            // Adds a handler without a lock: it reads the current delegate and builds the combined
            // one, and CompareExchange stores that only if the field still holds the value read.
            // If another thread changed the field in between, CompareExchange returns the newer
            // value, the loop condition fails and the combine is retried against it.
            add
            {
                System.EventHandler WakeUpRequestedEvent = this.WakeUpRequestedEvent;
                System.EventHandler eventDelegate;
                EventHandler combined;
                do
                {
                    eventDelegate = WakeUpRequestedEvent;
                    combined = (EventHandler)Delegate.Combine(eventDelegate, value);
                    WakeUpRequestedEvent = Interlocked.CompareExchange(ref this.WakeUpRequestedEvent, combined, eventDelegate);
                }
                while (WakeUpRequestedEvent != eventDelegate);
            }
            // Same retry loop as add, using Delegate.Remove; removing a handler that was never
            // added leaves the delegate unchanged.
            remove
            {
                System.EventHandler WakeUpRequestedEvent = this.WakeUpRequestedEvent;
                System.EventHandler eventDelegate;
                EventHandler remaining;
                do
                {
                    eventDelegate = WakeUpRequestedEvent;
                    remaining = (EventHandler)Delegate.Remove(eventDelegate, value);
                    WakeUpRequestedEvent = Interlocked.CompareExchange(ref this.WakeUpRequestedEvent, remaining, eventDelegate);
                }
                while (WakeUpRequestedEvent != eventDelegate);
            }
        }

        /// <summary>
        /// Raises WakeUpRequested for current subscribers and returns quietly when there are none.
        /// </summary>
        public void WakeUp()
        {
            Common.Logger.LogDebug(String.Format("{0}.{1}", "SolveMultiFamilyProgressViewModel", "WakeUp"));

            // Working from a local copy means a concurrent remove between the null check and the
            // call cannot leave a null delegate to invoke.
            EventHandler wakeUpRequestedEvent = this.WakeUpRequestedEvent;
            if (wakeUpRequestedEvent == null)
            {
                return;
            }
            wakeUpRequestedEvent(this, EventArgs.Empty);
        }

        #endregion

        #region Dependency Properties

        /// <summary>
        /// Registered without metadata, so each property starts at its type's default (false, null
        /// or 0) until it is set; CurrentValue is never set in this class and begins at 0.
        /// </summary>
        public static readonly DependencyProperty IsSolvingProperty = DependencyProperty.Register("IsSolving", typeof(bool), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty IsAssemblingProperty = DependencyProperty.Register("IsAssembling", typeof(bool), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty MessageProperty = DependencyProperty.Register("Message", typeof(string), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty MaxValueProperty = DependencyProperty.Register("MaxValue", typeof(int), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty CurrentValueProperty = DependencyProperty.Register("CurrentValue", typeof(int), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime", typeof(Nullable<DateTime>), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty ElapsedTimeProperty = DependencyProperty.Register("ElapsedTime", typeof(Nullable<TimeSpan>), typeof(SolveMultiFamilyProgressViewModel));
        public static readonly DependencyProperty IsSolveJobProperty = DependencyProperty.Register("IsSolveJob", typeof(bool), typeof(SolveMultiFamilyProgressViewModel));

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
            get { return (DateTime)GetValue(StartTimeProperty); }
            set { SetValue(StartTimeProperty, value); }
        }

        /// <summary>
        /// ElapsedTime is registered as a nullable TimeSpan and nothing here sets it, so the getter
        /// maps the null default to a zero TimeSpan instead of unboxing null.
        /// </summary>
        public TimeSpan ElapsedTime
        {
            get { return (TimeSpan)(GetValue(ElapsedTimeProperty) ?? new TimeSpan()); }
            set { SetValue(ElapsedTimeProperty, value); }
        }

        public bool IsSolveJob
        {
            get { return (bool)GetValue(IsSolveJobProperty); }
            set { SetValue(IsSolveJobProperty, value); }
        }

        /// <summary>
        /// These three are plain CLR properties over private fields, not dependency properties, so
        /// changing them raises no binding notification.
        /// </summary>
        public SolveRequest SolveRequest
        {
            get { return _SolveRequest; }
            set { _SolveRequest = value; }
        }

        public List<UnitTabViewModel> Units
        {
            get { return _Units; }
            set { _Units = value; }
        }

        public GeneralTabViewModel GeneralInfo
        {
            get { return _GeneralInfo; }
            set { _GeneralInfo = value; }
        }


        #endregion


    }


}
