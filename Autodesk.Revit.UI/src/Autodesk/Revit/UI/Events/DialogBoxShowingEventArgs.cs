using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

/// <summary>Passes data to the handler for the Revit DialogBoxShowing event before the operation is done.</summary>
public partial class DialogBoxShowingEventArgs : RevitAPIPreEventArgs
{
    /// <summary>
    /// A proxy that is not a DialogBoxShowingEventArgsProxy reaches the base as null.
    /// </summary>
    internal DialogBoxShowingEventArgs(object proxy)
        : base(proxy as DialogBoxShowingEventArgsProxy)
    {
    }

    internal DialogBoxShowingEventArgsProxy getProxyAsDialogBoxShowingEventArgsProxy()
    {
        return base.getProxy() as DialogBoxShowingEventArgsProxy;
    }
}
