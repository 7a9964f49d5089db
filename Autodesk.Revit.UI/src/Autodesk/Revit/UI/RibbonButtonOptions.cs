/*
 * Public, disposable shell over a RibbonButtonOptionsProxy kept in m_proxy; all state lives in the
 * proxy. IsValidObject forwards to the proxy. Dispose() runs Dispose(true), then OnDispose, then
 * ReleaseUnmanagedResources(true), which disposes the proxy if one is held.
 */
namespace Autodesk.Revit.UI {
	public class RibbonButtonOptions : global::System.IDisposable {
		internal global::Autodesk.Revit.Proxy.UI.RibbonButtonOptionsProxy m_proxy;
		internal RibbonButtonOptions(object proxy)
			: base() {
			m_proxy = proxy as global::Autodesk.Revit.Proxy.UI.RibbonButtonOptionsProxy;
		}
		
		private void OnDispose() {
			ReleaseUnmanagedResources(true);
		}
		
		private void OnFinalize() {
			ReleaseUnmanagedResources(false);
		}
		/// <summary>
		/// The U1 attribute marshals the flag as a single byte. Only a true flag disposes the
		/// proxy, and KeepAlive runs in both cases.
		/// </summary>
		protected virtual void ReleaseUnmanagedResources([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing) {
			if (disposing) {
				global::Autodesk.Revit.Proxy.UI.RibbonButtonOptionsProxy tmp = m_proxy;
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
				functionReturnValue = getProxyAsRibbonButtonOptionsProxy().IsValidObject;
				global::System.GC.KeepAlive(this);
				return functionReturnValue;
			}
		}
		internal global::Autodesk.Revit.Proxy.UI.RibbonButtonOptionsProxy getProxy() {
			return m_proxy;
		}
		
		internal global::Autodesk.Revit.Proxy.UI.RibbonButtonOptionsProxy getProxyAsRibbonButtonOptionsProxy() {
			return this.getProxy();
		}
		/// <summary>
		/// True comes from the public Dispose and disposes the proxy; false goes through
		/// OnFinalize, which releases nothing.
		/// </summary>
		protected virtual void Dispose([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing) {
			if (disposing) {
				this.OnDispose();
			} else {
				this.OnFinalize();
			}
		}
		
		public void Dispose() {
			Dispose(true);
			global::System.GC.SuppressFinalize(this);
			global::System.GC.KeepAlive(this);
		}
	}
}
