	/// <summary>
	/// Relays a DialogBoxShowingEventArgsProxy event to the public
	/// EventHandler&lt;DialogBoxShowingEventArgs&gt; of the UIApplication passed to the
	/// constructor. The handler fetches that delegate from the host's proxy through
	/// getCurrentPublicEventHandler; if the as cast yields null, it returns without converting
	/// anything. Otherwise Module1.DialogBoxShowingEventArgsToPublic and Module1.ToPublicObject
	/// fill in the public args and sender before the delegate runs.
	/// </summary>
	internal class UIApplicationDialogBoxShowingEventHelper {
		private global::Autodesk.Revit.UI.UIApplication m_eventHost;
		internal UIApplicationDialogBoxShowingEventHelper(global::Autodesk.Revit.UI.UIApplication eventHost) : base() {
			m_eventHost = eventHost;
		}
		
		internal void DialogBoxShowingEventHandler(object sender, global::Autodesk.Revit.Proxy.UI.Events.DialogBoxShowingEventArgsProxy args) {
			global::System.EventHandler<global::Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs> del;
			object sender0;
			global::Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs publicArgs1 = default(global::Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs);
			sender0 = default(object);
			del = m_eventHost.getProxyAsUIApplicationProxy().getCurrentPublicEventHandler() as global::System.EventHandler<global::Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs>;
			if ((del != (global::System.EventHandler<global::Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs>)null)) {
				publicArgs1 = null;
				global::Module1.DialogBoxShowingEventArgsToPublic(args, ref publicArgs1);
				sender0 = null;
				global::Module1.ToPublicObject(sender, ref sender0);
				del(sender0, publicArgs1);
			}
			global::System.GC.KeepAlive(this);
		}
	}
