using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

/// <summary>Passes data to the handler for the Revit ApplicationClosing event before the operation is done.</summary>
public class ApplicationClosingEventArgs : RevitAPIPreEventArgs
{
    /// <summary>
    /// A proxy of any other type reaches the base as null through the as cast.
    /// </summary>
    internal ApplicationClosingEventArgs(object proxy)
        : base(proxy as ApplicationClosingEventArgsProxy)
    {
    }

    internal ApplicationClosingEventArgsProxy getProxyAsApplicationClosingEventArgsProxy()
    {
        return base.getProxy() as ApplicationClosingEventArgsProxy;
    }
}
