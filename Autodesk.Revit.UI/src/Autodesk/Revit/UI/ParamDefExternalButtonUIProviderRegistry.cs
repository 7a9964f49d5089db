/*
 * Owns a ParamDefExternalButtonUIProviderRegistryProxy and exposes its IsValidObject flag.
 * Disposal runs Dispose(), then Dispose(true), then ReleaseOnDispose, then
 * ReleaseUnmanagedResources, which disposes the proxy. The finalize route, Dispose(false), reaches
 * the same method but leaves the proxy alone.
 */
using System;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ParamDefExternalButtonUIProviderRegistry : IDisposable
{
    internal ParamDefExternalButtonUIProviderRegistryProxy m_proxy;

    internal ParamDefExternalButtonUIProviderRegistry(object proxy)
    {
        // The as cast stores null for any argument of another type; release tolerates that, but
        // IsValidObject does not.
        m_proxy = proxy as ParamDefExternalButtonUIProviderRegistryProxy;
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
            // The null-conditional call lets a wrapper built around a non-matching object be
            // disposed without error.
            m_proxy?.Dispose();
        }
        GC.KeepAlive(this);
    }

    public bool IsValidObject
    {
        get
        {
            // Reads through the proxy without a null check, so this throws NullReferenceException
            // when m_proxy is null.
            bool result = getProxyAsParamDefExternalButtonUIProviderRegistryProxy().IsValidObject;
            GC.KeepAlive(this);
            return result;
        }
    }

    internal ParamDefExternalButtonUIProviderRegistryProxy getProxy()
    {
        return m_proxy;
    }

    internal ParamDefExternalButtonUIProviderRegistryProxy getProxyAsParamDefExternalButtonUIProviderRegistryProxy()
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
        // Dispose(true) has already released the proxy, so the runtime is told not to run a
        // finalizer for this object; m_proxy stays set, and a second Dispose() disposes it again.
        GC.SuppressFinalize(this);
        GC.KeepAlive(this);
    }
}
