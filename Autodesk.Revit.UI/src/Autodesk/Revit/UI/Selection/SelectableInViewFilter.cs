/*
 * An ElementSlowFilter whose state lives in a SelectableInViewFilterProxy handed to the base
 * constructor. The public constructors get that proxy from
 * Module1.CreateSelectableInViewFilterProxy with the document and view id, and pass inverted only
 * when it is given. The internal constructor wraps an existing object through an as cast.
 */
namespace Autodesk.Revit.UI.Selection {
	public class SelectableInViewFilter : global::Autodesk.Revit.DB.ElementSlowFilter {
		internal SelectableInViewFilter(object proxy)
			: base(proxy as global::Autodesk.Revit.Proxy.UI.Selection.SelectableInViewFilterProxy) {
		}
		public SelectableInViewFilter(global::Autodesk.Revit.DB.Document document, global::Autodesk.Revit.DB.ElementId viewId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool inverted)
			: base(global::Module1.CreateSelectableInViewFilterProxy(document, viewId, inverted)) {
		}
		public SelectableInViewFilter(global::Autodesk.Revit.DB.Document document, global::Autodesk.Revit.DB.ElementId viewId)
			: base(global::Module1.CreateSelectableInViewFilterProxy(document, viewId)) {
		}
		internal global::Autodesk.Revit.Proxy.UI.Selection.SelectableInViewFilterProxy getProxyAsSelectableInViewFilterProxy() {
			// Returns null if the base proxy is of another type.
			return this.getProxy() as global::Autodesk.Revit.Proxy.UI.Selection.SelectableInViewFilterProxy;
		}
	}
}
