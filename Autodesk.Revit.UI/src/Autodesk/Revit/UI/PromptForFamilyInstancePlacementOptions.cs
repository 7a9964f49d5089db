/*
 * Holds options for an interactive family-instance placement prompt as a thin wrapper over an
 * options proxy. An instance gets its proxy in one of three ways: a new default proxy, an existing
 * proxy object, or a duplicate of another instance's proxy. Dispose disposes the proxy and
 * suppresses finalization, while the finalizer leaves the proxy alone.
 */
#nullable enable
using System;
using Autodesk.Revit.Proxy.UI;

namespace Autodesk.Revit.UI
{
  public class PromptForFamilyInstancePlacementOptions : IDisposable
  {
    internal PromptForFamilyInstancePlacementOptionsProxy m_proxy;

    internal PromptForFamilyInstancePlacementOptions(object proxy)
    {
      // The as cast turns an argument of any other type into a null proxy instead of throwing.
      this.m_proxy = proxy as PromptForFamilyInstancePlacementOptionsProxy;
    }

    public PromptForFamilyInstancePlacementOptions(
      PromptForFamilyInstancePlacementOptions other)
    {
      // A null source yields a wrapper with no proxy. Dispose then skips the missing proxy, but
      // IsValidObject dereferences null.
      this.m_proxy = other != null ? other.getProxy().Duplicate() : (PromptForFamilyInstancePlacementOptionsProxy) null;
      GC.KeepAlive((object) this);
    }

    public PromptForFamilyInstancePlacementOptions()
    {
      this.m_proxy = new PromptForFamilyInstancePlacementOptionsProxy();
      GC.KeepAlive((object) this);
    }

    ~PromptForFamilyInstancePlacementOptions() => this.ReleaseUnmanagedResources(false);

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
      // Only the disposing path reaches the proxy. A finalizer call passes false and only keeps
      // this object alive until the end of the method.
      if (disposing)
      {
        PromptForFamilyInstancePlacementOptionsProxy instancePlacementOptionsProxy = this.m_proxy;
        if (instancePlacementOptionsProxy != null)
          instancePlacementOptionsProxy.Dispose();
      }
      GC.KeepAlive((object) this);
    }

    public bool IsValidObject
    {
      get
      {
        // Validity is read from the proxy on every access and is never cached.
        int validObject = this.getProxyAsPromptForFamilyInstancePlacementOptionsProxy().IsValidObject ? 1 : 0;
        GC.KeepAlive((object) this);
        return validObject != 0;
      }
    }

    internal PromptForFamilyInstancePlacementOptionsProxy getProxy()
    {
      return this.m_proxy;
    }

    internal PromptForFamilyInstancePlacementOptionsProxy getProxyAsPromptForFamilyInstancePlacementOptionsProxy()
    {
      return this.getProxy();
    }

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
      // Suppressing finalization after the explicit dispose means the finalizer never runs for an
      // instance that was disposed this way.
      GC.SuppressFinalize((object) this);
      GC.KeepAlive((object) this);
    }
  }
}
