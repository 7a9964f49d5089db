using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

/// <summary>Passes data to the handler for the Revit MessageBoxShowing event before the operation is done.</summary>
public class MessageBoxShowingEventArgs : DialogBoxShowingEventArgs
{
    /// <summary>
    /// A proxy that is not a MessageBoxShowingEventArgsProxy is passed to the base as null.
    /// </summary>
    internal MessageBoxShowingEventArgs(object proxy)
        : base(proxy as MessageBoxShowingEventArgsProxy)
    {
    }

    internal MessageBoxShowingEventArgsProxy getProxyAsMessageBoxShowingEventArgsProxy()
    {
        return base.getProxy() as MessageBoxShowingEventArgsProxy;
    }
}
