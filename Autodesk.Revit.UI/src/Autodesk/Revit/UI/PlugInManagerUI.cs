/*
 * Owns a PlugInManagerUIProxy, reports its IsValidObject flag and releases it through IDisposable.
 * Dispose() goes through Dispose(true) to ReleaseUnmanagedResources, which disposes the proxy, and
 * then suppresses finalization.
 */
using System;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class PlugInManagerUI : IDisposable
{
    internal PlugInManagerUIProxy m_proxy;

    internal PlugInManagerUI(object proxy)
    {
        // m_proxy becomes null when the argument is not a PlugInManagerUIProxy.
        m_proxy = proxy as PlugInManagerUIProxy;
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
        // The proxy is disposed only on the disposing path; Dispose(false) only keeps this object
        // alive to the end of the call.
        if (disposing)
        {
            m_proxy?.Dispose();
        }
        GC.KeepAlive(this);
    }

    public bool IsValidObject
    {
        get
        {
            // Throws NullReferenceException if m_proxy is null, since the proxy is read without a
            // check.
            bool result = getProxyAsPlugInManagerUIProxy().IsValidObject;
            GC.KeepAlive(this);
            return result;
        }
    }

    internal PlugInManagerUIProxy getProxy()
    {
        return m_proxy;
    }

    internal PlugInManagerUIProxy getProxyAsPlugInManagerUIProxy()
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
        // m_proxy is not cleared, so calling Dispose() twice disposes the same proxy twice.
        GC.SuppressFinalize(this);
        GC.KeepAlive(this);
    }
}
