/*
 * Owns a SiteLinkerUIDataProxy, which ISiteLinkerUIServerManagedWrapper converts into this type
 * before calling ShowLinkDlg. IsValidObject reads the proxy's flag, and Dispose() disposes the
 * proxy and then suppresses finalization.
 */
using System;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class SiteLinkerUIData : IDisposable
{
    internal SiteLinkerUIDataProxy m_proxy;

    internal SiteLinkerUIData(object proxy)
    {
        // Any argument that is not a SiteLinkerUIDataProxy leaves m_proxy null.
        m_proxy = proxy as SiteLinkerUIDataProxy;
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
            // Only an explicit Dispose() gets here with disposing true; Dispose(false) leaves the
            // proxy alone.
            m_proxy?.Dispose();
        }
        GC.KeepAlive(this);
    }

    public bool IsValidObject
    {
        get
        {
            // Reads the proxy without a null check, so a null m_proxy throws
            // NullReferenceException.
            bool result = getProxyAsSiteLinkerUIDataProxy().IsValidObject;
            GC.KeepAlive(this);
            return result;
        }
    }

    internal SiteLinkerUIDataProxy getProxy()
    {
        return m_proxy;
    }

    internal SiteLinkerUIDataProxy getProxyAsSiteLinkerUIDataProxy()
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
        // m_proxy is left set, so a second Dispose() calls the proxy's Dispose again.
        GC.SuppressFinalize(this);
        GC.KeepAlive(this);
    }
}
