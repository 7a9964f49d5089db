/*
 * Wraps a view proxy that is handed in from elsewhere in the assembly. There is no public
 * constructor, so instances come only through the internal one. Validity queries and disposal both
 * go through that proxy, and an explicit Dispose is the only path that disposes it.
 */
#nullable enable
using System;
using Autodesk.Revit.Proxy.UI;

namespace Autodesk.Revit.UI
{
  public partial class UIView : IDisposable
  {
    internal UIViewProxy m_proxy;

    /// <summary>
    /// An argument that is not a UIViewProxy produces a null proxy, which disposal skips.
    /// </summary>
    internal UIView(object proxy) => this.m_proxy = proxy as UIViewProxy;

    ~UIView() => this.ReleaseUnmanagedResources(false);

    private void ReleaseOnDispose()
    {
      this.ReleaseUnmanagedResources(true);
    }

    private void ReleaseOnFinalize()
    {
      this.ReleaseUnmanagedResources(false);
    }

    protected virtual void ReleaseUnmanagedResources(bool disposing)
    {
      // The finalizer passes false, so it never touches the proxy, which may already be finalized.
      if (disposing)
      {
        UIViewProxy uiViewProxy = this.m_proxy;
        if (uiViewProxy != null)
          uiViewProxy.Dispose();
      }
      GC.KeepAlive((object) this);
    }

    public bool IsValidObject
    {
      get
      {
        // Asks the proxy for validity each time, so the result reflects the proxy's current state.
        int validObject = this.getProxyAsUIViewProxy().IsValidObject ? 1 : 0;
        GC.KeepAlive((object) this);
        return validObject != 0;
      }
    }

    internal UIViewProxy getProxy() => this.m_proxy;

    internal UIViewProxy getProxyAsUIViewProxy() => this.getProxy();

    protected virtual void Dispose(bool disposing)
    {
      if (disposing)
        this.ReleaseOnDispose();
      else
        this.ReleaseOnFinalize();
    }

    public void Dispose()
    {
      this.Dispose(true);
      GC.SuppressFinalize((object) this);
      GC.KeepAlive((object) this);
    }
  }
}
