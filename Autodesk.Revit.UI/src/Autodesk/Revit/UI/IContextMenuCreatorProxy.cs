/*
 * Wraps a native IContextMenuCreatorNativeWrapper as a managed, disposable IContextMenuCreator.
 * Every dispose path ends in ReleaseUnmanagedResources: an explicit Dispose releases the native
 * wrapper, while the finalizer passes false and leaves the wrapper alone.
 */
using Autodesk.Revit.Proxy.UI;

using System;
using System.Runtime.InteropServices;

namespace Autodesk.Revit.UI
{
	internal partial class IContextMenuCreatorProxy : IContextMenuCreator, IDisposable
	{
		private IContextMenuCreatorNativeWrapper m_proxy;

		internal IContextMenuCreatorProxy(object pNativeWrapper)
		{
			// An object of any other type leaves m_proxy null, which the null-conditional dispose
			// tolerates.
			m_proxy = (pNativeWrapper as IContextMenuCreatorNativeWrapper);
		}

		~IContextMenuCreatorProxy()
		{
			ReleaseUnmanagedResources(disposing: false);
		}

		private void DisposeManaged()
		{
			ReleaseUnmanagedResources(true);
		}

		private void DisposeUnmanaged()
		{
			ReleaseUnmanagedResources(false);
		}

		protected virtual void ReleaseUnmanagedResources([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				m_proxy?.Dispose();
			}
			GC.KeepAlive(this);
		}

		internal IContextMenuCreatorNativeWrapper getProxy()
		{
			return m_proxy;
		}

		internal IContextMenuCreatorNativeWrapper getProxyAsIContextMenuCreatorBase()
		{
			return getProxy();
		}

		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				DisposeManaged();
			}
			else
			{
				DisposeUnmanaged();
			}
		}

		public void Dispose()
		{
			Dispose(disposing: true);
			// The release has already happened, so the finalizer does not need to run later.
			GC.SuppressFinalize(this);
			GC.KeepAlive(this);
		}
	}
}
