/*
 * Holds a MacroManagerUIProxy and ties its lifetime to this object through IDisposable.
 * IsValidObject reads the flag straight from the proxy. Dispose() disposes the proxy and
 * suppresses finalization.
 */
using System;
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;

namespace Autodesk.Revit.UI
{
	internal class MacroManagerUI : IDisposable
	{
		internal MacroManagerUIProxy m_proxy;

		internal MacroManagerUI(object proxy)
		{
			// Any object that is not a MacroManagerUIProxy leaves m_proxy null.
			m_proxy = proxy as MacroManagerUIProxy;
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
				// With disposing false this is skipped, so only an explicit Dispose() releases the
				// proxy.
				m_proxy?.Dispose();
			}
			GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			get
			{
				// There is no null check, so a null m_proxy makes this throw
				// NullReferenceException.
				bool result = getProxyAsMacroManagerUIProxy().IsValidObject;
				GC.KeepAlive(this);
				return result;
			}
		}

		internal MacroManagerUIProxy getProxy()
		{
			return m_proxy;
		}

		internal MacroManagerUIProxy getProxyAsMacroManagerUIProxy()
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
			GC.SuppressFinalize(this);
			GC.KeepAlive(this);
		}
	}
}
