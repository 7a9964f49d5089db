/*
 * Connects internal proxy objects to public Revit UI API types. Each of the three event helper
 * classes keeps the UIApplication that hosts it. When a proxy event arrives, the helper asks the
 * host's proxy for the current public handler, converts the proxy arguments and sender to public
 * types through Module1, and calls that handler. ViewSheetSetUI and UISaveAsOptions each wrap one
 * proxy object and dispose it only on the explicit Dispose path. GC.KeepAlive calls keep each
 * wrapper reachable until its proxy work has finished.
 */
#region Autodesk.Revit.UI.UIApplication

using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.Proxy.UI;
using Autodesk.Revit.Proxy.UI.Events;
using Autodesk.Revit.UI.Events;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;

#region EventHelper Classes

/// <summary>
/// Forwards one proxy event to the public handler that the host's proxy reports as current; the
/// other two helpers follow exactly the same steps for their own argument types.
/// </summary>
internal class UIApplicationRecentPinStatusChangedEventHelper
{
    Autodesk.Revit.UI.UIApplication m_eventHost;
    internal UIApplicationRecentPinStatusChangedEventHelper(Autodesk.Revit.UI.UIApplication eventHost)
    {
        m_eventHost = eventHost;
    }

    internal void RecentPinStatusChangedEventHandler(Object sender, RecentPinStatusChangedEventArgsProxy args)
    {
        // The as-cast gives null when no handler is current or the current delegate has a
        // different argument type, and in that case nothing is invoked.
        System.EventHandler<Autodesk.Revit.UI.Events.RecentPinStatusChangedEventArgs> concreteHandler = m_eventHost.getProxyAsUIApplicationProxy().getCurrentPublicEventHandler() as System.EventHandler<Autodesk.Revit.UI.Events.RecentPinStatusChangedEventArgs>;
        if (concreteHandler != null)
        {
            Autodesk.Revit.UI.Events.RecentPinStatusChangedEventArgs revitArgs = null;
            // Fills revitArgs through the ref parameter with a public event-args object built from
            // the proxy args; the sender is converted the same way just below.
            Module1.RecentPinStatusChangedEventArgsToPublic(args, ref revitArgs);

            Object revitSender = null;
            Module1.ToPublicObject(sender, ref revitSender);
            concreteHandler(revitSender, revitArgs);
        }

        // Keeps the helper, and through it m_eventHost, reachable until the public handler has
        // returned.
        GC.KeepAlive(this);
    }
}

/// <summary>
/// Same lookup, conversion and call as the pin-status helper, for visibility option change events.
/// </summary>
internal class UIApplicationProjectVisibilityOptionsChangedEventHelper
{
    Autodesk.Revit.UI.UIApplication m_eventHost;
    internal UIApplicationProjectVisibilityOptionsChangedEventHelper(Autodesk.Revit.UI.UIApplication eventHost)
    {
        m_eventHost = eventHost;
    }

    internal void ProjectVisibilityOptionsChangedEventHandler(Object sender, ProjectVisibilityOptionsChangedEventArgsProxy args)
    {
        System.EventHandler<Autodesk.Revit.UI.Events.ProjectVisibilityOptionsChangedEventArgs> concreteHandler = m_eventHost.getProxyAsUIApplicationProxy().getCurrentPublicEventHandler() as System.EventHandler<Autodesk.Revit.UI.Events.ProjectVisibilityOptionsChangedEventArgs>;
        if (concreteHandler != null)
        {
            Autodesk.Revit.UI.Events.ProjectVisibilityOptionsChangedEventArgs revitArgs = null;
            Module1.ProjectVisibilityOptionsChangedEventArgsToPublic(args, ref revitArgs);

            Object revitSender = null;
            Module1.ToPublicObject(sender, ref revitSender);
            concreteHandler(revitSender, revitArgs);
        }

        GC.KeepAlive(this);
    }
}

/// <summary>
/// Same lookup, conversion and call as the pin-status helper, for macro update events.
/// </summary>
internal class UIApplicationMacroUpdatedEventHelper
{
    Autodesk.Revit.UI.UIApplication m_eventHost;
    internal UIApplicationMacroUpdatedEventHelper(Autodesk.Revit.UI.UIApplication eventHost)
    {
        m_eventHost = eventHost;
    }

    internal void MacroUpdatedEventHandler(Object sender, MacroUpdatedEventArgsProxy args)
    {
        System.EventHandler<Autodesk.Revit.UI.Events.MacroUpdatedEventArgs> concreteHandler = m_eventHost.getProxyAsUIApplicationProxy().getCurrentPublicEventHandler() as System.EventHandler<Autodesk.Revit.UI.Events.MacroUpdatedEventArgs>;
        if (concreteHandler != null)
        {
            Autodesk.Revit.UI.Events.MacroUpdatedEventArgs revitArgs = null;
            Module1.MacroUpdatedEventArgsToPublic(args, ref revitArgs);

            Object revitSender = null;
            Module1.ToPublicObject(sender, ref revitSender);
            concreteHandler(revitSender, revitArgs);
        }

        GC.KeepAlive(this);
    }
}
#endregion
#endregion // Autodesk.Revit.UI.UIApplication

#region RevitAPIUI.Helpers.ViewSheetSetUI
namespace Autodesk.Revit.UI
{
    /// <summary>
    /// Wraps one ViewSheetSetUIProxy; IsValidObject asks the proxy directly, and Dispose releases
    /// it.
    /// </summary>
    internal class ViewSheetSetUI : IDisposable
    {
        internal ViewSheetSetUIProxy m_proxy = null;

        internal ViewSheetSetUI(object proxy)
        { 
            // The as-cast leaves m_proxy null when the object is of another type;
            // ReleaseUnmanagedResources then has nothing to dispose.
            m_proxy = proxy as ViewSheetSetUIProxy;
        }

        private void ThisExplicitDispose()
        { 
            ReleaseUnmanagedResources(true);
        }

        private void ThisExplicitFinalize()
        { 
            ReleaseUnmanagedResources(false);
        }

        /// <summary>
        /// Only the disposing path (true) releases the proxy; the finalize path (false) leaves it
        /// untouched and just keeps this object alive to the end of the call.
        /// </summary>
        protected virtual void ReleaseUnmanagedResources([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            { 
                if (m_proxy != null)
                {
                    m_proxy.Dispose();
                }
            }
            GC.KeepAlive(this);
        }

        public bool IsValidObject
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool isValidObjectResult = getProxyAsViewSheetSetUIProxy().IsValidObject;
                GC.KeepAlive(this);
                return isValidObjectResult;
            }        
        }

        internal ViewSheetSetUIProxy getProxy()
        { 
            return m_proxy;
        }

        internal ViewSheetSetUIProxy getProxyAsViewSheetSetUIProxy()                                                
        {            
            return getProxy();
        }
        #region IDisposable Members
        #region Explicit/Finalize
        /// <summary>
        /// Routes true to the explicit-dispose path and false to the finalize path, and both end in
        /// ReleaseUnmanagedResources.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.ThisExplicitDispose();
            }
            else
            {
                this.ThisExplicitFinalize();
            }
        }
        #endregion

        #region Managed Destructor
        public void Dispose()
        {
            // True indicates that we are calling the dispose method
            Dispose(true);

            // Called after the proxy has been released, so the runtime no longer queues this
            // object for finalization.
            GC.SuppressFinalize(this);
            GC.KeepAlive(this);
        }
        #endregion
        #endregion 
   }
}
#endregion RevitAPIUI.Helpers.ViewSheetSetUI

#region Autodesk.Revit.UI.UISaveAsOptions
namespace Autodesk.Revit.UI
{
    /// <summary>
    /// Public wrapper around a UISaveAsOptionsProxy, with the same dispose pattern as
    /// ViewSheetSetUI.
    /// </summary>
    public class UISaveAsOptions : IDisposable
    {
        internal Autodesk.Revit.Proxy.UI.UISaveAsOptionsProxy m_proxy = null;

        /// <summary>
        /// Wraps a proxy that already exists; a value of any other type leaves m_proxy null.
        /// </summary>
        internal UISaveAsOptions(object proxy)
        { 
            m_proxy = proxy as Autodesk.Revit.Proxy.UI.UISaveAsOptionsProxy;
        }

        /// <summary>
        /// The constructor
        /// </summary>
        public UISaveAsOptions()
        {
            // Gets a newly created proxy from Module1, which this wrapper then owns and releases
            // on Dispose.
            m_proxy = Module1.CreateUISaveAsOptionsProxy();
            GC.KeepAlive(this);
        }

        private void ThisExplicitDispose()
        {
            ReleaseUnmanagedResources(true);
        }

        private void ThisExplicitFinalize()
        {
            ReleaseUnmanagedResources(false);
        }

        /// <summary>
        /// As in ViewSheetSetUI, only Dispose(true) reaches m_proxy.Dispose; the finalize path
        /// releases nothing.
        /// </summary>
        protected virtual void ReleaseUnmanagedResources([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                if (m_proxy != null)
                {
                    m_proxy.Dispose();
                }
            }

            GC.KeepAlive(this);
        }

        /// <summary>
        /// Indicates if this object is valid
        /// </summary>
        public bool IsValidObject
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                // Reads validity from the proxy, so the answer reflects the proxy's state rather
                // than this wrapper's.
                bool isValidObjectResult = getProxyAsUISaveAsOptionsProxy().IsValidObject;
                GC.KeepAlive(this);
                return isValidObjectResult;
            }
        }

        internal Autodesk.Revit.Proxy.UI.UISaveAsOptionsProxy getProxy()
        {
            return m_proxy;
        }

        internal Autodesk.Revit.Proxy.UI.UISaveAsOptionsProxy getProxyAsUISaveAsOptionsProxy()
        {
            return getProxy();
        }
        #region IDisposable Members

        #region Explicit/Finalize
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.ThisExplicitDispose();
            }
            else
            {
                this.ThisExplicitFinalize();
            }
        }
        #endregion

        #region Managed Destructor
        public void Dispose()
        {
            // True indicates that we are calling the dispose method
            Dispose(true);

            GC.SuppressFinalize(this);
            GC.KeepAlive(this);
        }
        #endregion
        #endregion
    }
}
#endregion // Autodesk.Revit.UI.UISaveAsOptions
