/*
 * Owns a ProjectBrowserItemInfoProxy and exposes its IsValidObject flag. Disposal flows from
 * Dispose() through Dispose(true) and ReleaseOnDispose to ReleaseUnmanagedResources, which
 * disposes the proxy. The Dispose(false) route reaches the same method but does not touch the
 * proxy.
 */
using System;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ProjectBrowserItemInfo : IDisposable
{
    internal ProjectBrowserItemInfoProxy m_proxy;

    internal ProjectBrowserItemInfo(object proxy)
    {
        // Stores null when the argument is not a ProjectBrowserItemInfoProxy.
        m_proxy = proxy as ProjectBrowserItemInfoProxy;
    }

    private void ReleaseOnDispose()
    {
        ReleaseUnmanagedResources(disposing: true);
    }

    private void ReleaseOnFinalize()
    {
        ReleaseUnmanagedResources(disposing: false);
    }

    protected virtual void ReleaseUnmanagedResources(bool disposing)
    {
        if (disposing)
        {
            // The null-conditional call means disposing a wrapper with a null proxy does nothing
            // rather than throwing.
            m_proxy?.Dispose();
        }
        GC.KeepAlive(this);
    }

    public bool IsValidObject
    {
        get
        {
            // No null check here: a null m_proxy throws NullReferenceException.
            bool result = getProxyAsProjectBrowserItemInfoProxy().IsValidObject;
            GC.KeepAlive(this);
            return result;
        }
    }

    internal ProjectBrowserItemInfoProxy getProxy()
    {
        return m_proxy;
    }

    internal ProjectBrowserItemInfoProxy getProxyAsProjectBrowserItemInfoProxy()
    {
        return getProxy();
    }

    protected virtual void Dispose(bool disposing)
    {
        if (!disposing)
        {
            ReleaseOnFinalize();
            return;
        }
        ReleaseOnDispose();
    }

    public void Dispose()
    {
        Dispose(disposing: true);
        // Finalization is suppressed after the proxy has been released, and m_proxy keeps its
        // reference, so a repeated Dispose() reaches the same proxy again.
        GC.SuppressFinalize(this);
        GC.KeepAlive(this);
    }
}
