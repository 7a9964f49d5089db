/*
 * Owns a ViewSheetSetUIDataProxy, which IViewSheetSetUIServerManagedWrapper converts into this
 * type before calling ShowDialog. IsValidObject reads the proxy's flag. Dispose() disposes the
 * proxy through Dispose(true) and then suppresses finalization.
 */
using System;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ViewSheetSetUIData : IDisposable
{
    internal ViewSheetSetUIDataProxy m_proxy;

    internal ViewSheetSetUIData(object proxy)
    {
        // Stores null when the argument is not a ViewSheetSetUIDataProxy.
        m_proxy = proxy as ViewSheetSetUIDataProxy;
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
            // Only the disposing path releases the proxy, and the ?. makes a null proxy a no-op.
            m_proxy?.Dispose();
        }
        GC.KeepAlive(this);
    }

    public bool IsValidObject
    {
        get
        {
            // Reads through m_proxy unguarded, so a null proxy throws NullReferenceException.
            bool result = getProxyAsViewSheetSetUIDataProxy().IsValidObject;
            GC.KeepAlive(this);
            return result;
        }
    }

    internal ViewSheetSetUIDataProxy getProxy()
    {
        return m_proxy;
    }

    internal ViewSheetSetUIDataProxy getProxyAsViewSheetSetUIDataProxy()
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
        // m_proxy is not reset, so disposing twice calls the proxy's Dispose twice.
        GC.SuppressFinalize(this);
        GC.KeepAlive(this);
    }
}
