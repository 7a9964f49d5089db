/*
 * Presents a native IParamDefExternalButtonUIProviderNativeWrapper as the managed
 * IParamDefExternalButtonUIProvider interface and owns its disposal. Dispose() goes through
 * Dispose(true) and ReleaseOnDispose to ReleaseUnmanagedResources, which disposes the held
 * wrapper, and then suppresses finalization.
 */
using System;
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal partial class IParamDefExternalButtonUIProviderProxy : IParamDefExternalButtonUIProvider, IDisposable
{
    private IParamDefExternalButtonUIProviderNativeWrapper m_proxy;

    internal IParamDefExternalButtonUIProviderProxy(object pNativeWrapper)
    {
        // The as cast leaves m_proxy null for an argument of any other type, and the ?. in the
        // release step tolerates that.
        m_proxy = pNativeWrapper as IParamDefExternalButtonUIProviderNativeWrapper;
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
        // Only the disposing path touches m_proxy; with disposing false, nothing but the KeepAlive
        // runs.
        if (disposing)
        {
            m_proxy?.Dispose();
        }
        GC.KeepAlive(this);
    }

    internal IParamDefExternalButtonUIProviderNativeWrapper getProxy()
    {
        return m_proxy;
    }

    internal IParamDefExternalButtonUIProviderNativeWrapper getProxyAsIParamDefExternalButtonUIProviderBase()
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
        // m_proxy is not cleared, so a second Dispose() disposes the same wrapper again.
        GC.SuppressFinalize(this);
        GC.KeepAlive(this);
    }
}
