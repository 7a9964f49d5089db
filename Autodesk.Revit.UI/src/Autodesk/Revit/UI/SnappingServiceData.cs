/*
 * Owns a SnappingServiceDataProxy, which ISnappingServerManagedWrapper converts into this type
 * before calling FindSnaps. IsValidObject reports the proxy's flag. Dispose() releases the proxy
 * through Dispose(true) and ReleaseUnmanagedResources, and then suppresses finalization.
 */
using System;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class SnappingServiceData : IDisposable
{
    internal SnappingServiceDataProxy m_proxy;

    internal SnappingServiceData(object proxy)
    {
        // The as cast leaves m_proxy null for any other argument type.
        m_proxy = proxy as SnappingServiceDataProxy;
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
            // The proxy is disposed only when disposing is true; the ?. avoids an exception if
            // m_proxy is null.
            m_proxy?.Dispose();
        }
        GC.KeepAlive(this);
    }

    public bool IsValidObject
    {
        get
        {
            // Unguarded access: throws NullReferenceException when m_proxy is null.
            bool result = getProxyAsSnappingServiceDataProxy().IsValidObject;
            GC.KeepAlive(this);
            return result;
        }
    }

    internal SnappingServiceDataProxy getProxy()
    {
        return m_proxy;
    }

    internal SnappingServiceDataProxy getProxyAsSnappingServiceDataProxy()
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
        // The reference is not cleared, so a repeated Dispose() disposes the same proxy again.
        GC.SuppressFinalize(this);
        GC.KeepAlive(this);
    }
}
