/*
 * Public IExternalData object that carries temporary-graphics command data;
 * ITemporaryGraphicsHandlerManagedWrapper converts a proxy into it before calling OnClick. One
 * constructor adopts an existing TemporaryGraphicsCommandDataProxy, and the other has Module1
 * create a new one. Either way, IsValidObject and disposal act on m_proxy.
 */
using System;
using Autodesk.Revit.DB.ExternalService;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

public class TemporaryGraphicsCommandData : IExternalData, IDisposable
{
    internal TemporaryGraphicsCommandDataProxy m_proxy;

    internal TemporaryGraphicsCommandData(object proxy)
    {
        // Adopts a proxy made elsewhere, or stores null if the argument is not a
        // TemporaryGraphicsCommandDataProxy.
        m_proxy = proxy as TemporaryGraphicsCommandDataProxy;
    }

    internal TemporaryGraphicsCommandData()
    {
        // Creates a fresh proxy through Module1, which this object then releases on Dispose().
        m_proxy = Module1.CreateTemporaryGraphicsCommandDataProxy();
        GC.KeepAlive(this);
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
            // Both constructors' proxies are disposed here, and only on the disposing path;
            // Dispose(false) releases nothing.
            m_proxy?.Dispose();
        }
        GC.KeepAlive(this);
    }

    public bool IsValidObject
    {
        get
        {
            // No null check, so a null m_proxy throws NullReferenceException.
            bool result = getProxyAsTemporaryGraphicsCommandDataProxy().IsValidObject;
            GC.KeepAlive(this);
            return result;
        }
    }

    internal TemporaryGraphicsCommandDataProxy getProxy()
    {
        return m_proxy;
    }

    internal TemporaryGraphicsCommandDataProxy getProxyAsTemporaryGraphicsCommandDataProxy()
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
        // m_proxy stays set after release, so a second Dispose() disposes the proxy again.
        GC.SuppressFinalize(this);
        GC.KeepAlive(this);
    }
}
