/*
 * Internal disposable wrapper that holds a RevitFileInfoProxy and has no state of its own. Dispose
 * leads to Dispose(true), then OnDispose, then ReleaseUnmanagedResources(true), which disposes the
 * held proxy. The false path through OnFinalize disposes nothing. IsValidObject forwards to the
 * proxy's own IsValidObject.
 */
namespace Autodesk.Revit.UI {
	internal class RevitFileInfo : global::System.IDisposable {
		internal global::Autodesk.Revit.Proxy.UI.RevitFileInfoProxy m_proxy;
		internal RevitFileInfo(object proxy)
			: base() {
			m_proxy = proxy as global::Autodesk.Revit.Proxy.UI.RevitFileInfoProxy;
		}
		
		private void OnDispose() {
			ReleaseUnmanagedResources(true);
		}
		
		private void OnFinalize() {
			ReleaseUnmanagedResources(false);
		}
		protected virtual void ReleaseUnmanagedResources([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing) {
			if (disposing) {
				global::Autodesk.Revit.Proxy.UI.RevitFileInfoProxy tmp = m_proxy;
				if (tmp != null) {
					((global::System.IDisposable) tmp).Dispose();
				}
			}
			global::System.GC.KeepAlive(this);
		}
		
		public bool IsValidObject {
			[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
			get  {
				bool functionReturnValue = false;
				// Reads through m_proxy with no null check, so a wrapper built from an object that
				// is not a RevitFileInfoProxy throws here. The field also keeps its reference
				// after Dispose, so this still reads from the disposed proxy.
				functionReturnValue = getProxyAsRevitFileInfoProxy().IsValidObject;
				global::System.GC.KeepAlive(this);
				return functionReturnValue;
			}
		}
		internal global::Autodesk.Revit.Proxy.UI.RevitFileInfoProxy getProxy() {
			return m_proxy;
		}
		
		internal global::Autodesk.Revit.Proxy.UI.RevitFileInfoProxy getProxyAsRevitFileInfoProxy() {
			return this.getProxy();
		}
		protected virtual void Dispose([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing) {
			if (disposing) {
				this.OnDispose();
			} else {
				this.OnFinalize();
			}
		}
		
		public void Dispose() {
			// Suppresses finalization once the proxy has been disposed; KeepAlive keeps this
			// object reachable until the calls above have finished.
			Dispose(true);
			global::System.GC.SuppressFinalize(this);
			global::System.GC.KeepAlive(this);
		}
	}
}
