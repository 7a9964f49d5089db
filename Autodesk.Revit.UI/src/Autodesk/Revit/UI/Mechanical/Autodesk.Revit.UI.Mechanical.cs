/*
 * Wraps a DuctFittingAndAccessoryPressureDropUIDataItemProxy using the same lifetime scheme as the
 * other UI wrappers. The internal constructor stores the proxy, and IsValidObject reads the
 * proxy's own flag. Dispose() disposes the proxy through Dispose(true), OnDisposing and
 * ReleaseUnmanagedResources, then suppresses finalization.
 */
using System;
using System.Runtime;
using System.Runtime.InteropServices;
using Autodesk.Revit;
using Autodesk.Revit.Proxy.UI.Mechanical;

namespace Autodesk.Revit.UI.Mechanical
{
	public class DuctFittingAndAccessoryPressureDropUIDataItem : IDisposable
	{
		internal DuctFittingAndAccessoryPressureDropUIDataItemProxy m_proxy;

		internal DuctFittingAndAccessoryPressureDropUIDataItem(object proxy)
		{
			// A proxy of any other type becomes null here, and reading IsValidObject afterwards
			// throws NullReferenceException.
			m_proxy = proxy as DuctFittingAndAccessoryPressureDropUIDataItemProxy;
		}

		private void OnDisposing()
		{
			ReleaseUnmanagedResources(true);
		}

		private void OnFinalizing()
		{
			ReleaseUnmanagedResources(false);
		}

		protected virtual void ReleaseUnmanagedResources([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				((IDisposable)m_proxy)?.Dispose();
			}
			GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				// The result comes straight from the proxy; GC.KeepAlive keeps the wrapper
				// reachable until that read has finished.
				bool isValidObject = getProxyAsDuctFittingAndAccessoryPressureDropUIDataItemProxy().IsValidObject;
				GC.KeepAlive(this);
				return isValidObject;
			}
		}

		internal DuctFittingAndAccessoryPressureDropUIDataItemProxy getProxy() => m_proxy;

		internal DuctFittingAndAccessoryPressureDropUIDataItemProxy getProxyAsDuctFittingAndAccessoryPressureDropUIDataItemProxy() => getProxy();

		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				OnDisposing();
			}
			else
			{
				OnFinalizing();
			}
		}

		public void Dispose()
		{
			Dispose(disposing: true);
			GC.SuppressFinalize(this);
			GC.KeepAlive(this);
		}
	}
}
