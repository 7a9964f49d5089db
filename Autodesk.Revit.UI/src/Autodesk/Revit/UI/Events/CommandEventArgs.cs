/*
 * Command event argument classes that each wrap a proxy object from the event layer. Each
 * constructor casts the incoming object to its own proxy type before handing it to the base, so an
 * object of any other type is stored as null. Each typed getter casts the stored proxy back in the
 * same way and likewise returns null on a mismatch.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;


namespace Autodesk.Revit.UI.Events
{
	public class CommandEventArgs : RevitEventArgs
	{
		internal CommandEventArgs(object proxy)
			: base(proxy as CommandEventArgsProxy)
		{
		}

		internal CommandEventArgsProxy getProxyAsCommandEventArgsProxy()
		{
			return base.getProxy() as CommandEventArgsProxy;
		}
	}

	public class BeforeExecutedEventArgs : CommandEventArgs
	{
		internal BeforeExecutedEventArgs(object proxy)
			: base(proxy as BeforeExecutedEventArgsProxy)
		{
		}

		internal BeforeExecutedEventArgsProxy getProxyAsBeforeExecutedEventArgsProxy()
		{
			return base.getProxy() as BeforeExecutedEventArgsProxy;
		}
	}

	public class ExecutedEventArgs : CommandEventArgs
	{
		internal ExecutedEventArgs(object proxy)
			: base(proxy as ExecutedEventArgsProxy)
		{
		}

		internal ExecutedEventArgsProxy getProxyAsExecutedEventArgsProxy()
		{
			return base.getProxy() as ExecutedEventArgsProxy;
		}
	}

	public class CanExecuteEventArgs : CommandEventArgs
	{
		internal CanExecuteEventArgs(object proxy)
			: base(proxy as CanExecuteEventArgsProxy)
		{
		}

		internal CanExecuteEventArgsProxy getProxyAsCanExecuteEventArgsProxy()
		{
			return base.getProxy() as CanExecuteEventArgsProxy;
		}
	}
}
