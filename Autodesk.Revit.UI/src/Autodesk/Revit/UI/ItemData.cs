/*
 * Wraps an item-data proxy and ties its lifetime to the standard dispose pattern. An explicit
 * Dispose disposes the proxy and suppresses the finalizer. The finalizer path releases nothing, so
 * the proxy is disposed only through an explicit Dispose call.
 */
#nullable enable
using System;
using Autodesk.Revit.Proxy.UI;

namespace Autodesk.Revit.UI
{
  public class ItemData : IDisposable
  {
    internal ItemDataProxy m_proxy;

    /// <summary>
    /// An argument that is not an ItemDataProxy leaves m_proxy null. Disposal tolerates that, but
    /// IsValidObject dereferences it.
    /// </summary>
    internal ItemData(object proxy) => this.m_proxy = proxy as ItemDataProxy;

    internal ItemData(string name)
    {
      this.m_proxy = new ItemDataProxy(name);
      GC.KeepAlive((object) this);
    }

    ~ItemData() => this.ReleaseUnmanagedResources(false);

    private void ReleaseOnDispose()
    {
      this.ReleaseUnmanagedResources(true);
    }

    private void ReleaseOnFinalize()
    {
      this.ReleaseUnmanagedResources(false);
    }

    /// <summary>
    /// Only the disposing path touches the proxy, since during finalization the proxy may already
    /// have been finalized itself.
    /// </summary>
    protected virtual void ReleaseUnmanagedResources(bool disposing)
    {
      if (disposing)
      {
        ItemDataProxy itemDataProxy = this.m_proxy;
        if (itemDataProxy != null)
          itemDataProxy.Dispose();
      }
      GC.KeepAlive((object) this);
    }

    public bool IsValidObject
    {
      get
      {
        int validObject = this.getProxyAsItemDataProxy().IsValidObject ? 1 : 0;
        GC.KeepAlive((object) this);
        return validObject != 0;
      }
    }

    internal ItemDataProxy getProxy() => this.m_proxy;

    internal ItemDataProxy getProxyAsItemDataProxy() => this.getProxy();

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
      // After an explicit dispose, SuppressFinalize stops the finalizer from running later for
      // this instance.
      GC.SuppressFinalize((object) this);
      GC.KeepAlive((object) this);
    }
  }
}
