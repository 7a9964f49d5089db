using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

/// <summary>Passes data to the handler for the Revit TaskDialogShowing event before the operation is done.</summary>
public class TaskDialogShowingEventArgs : DialogBoxShowingEventArgs
{
    /// <summary>
    /// A proxy that is not a TaskDialogShowingEventArgsProxy is passed to the base as null.
    /// </summary>
    internal TaskDialogShowingEventArgs(object proxy)
        : base(proxy as TaskDialogShowingEventArgsProxy)
    {
    }

    internal TaskDialogShowingEventArgsProxy getProxyAsTaskDialogShowingEventArgsProxy()
    {
        return base.getProxy() as TaskDialogShowingEventArgsProxy;
    }
}
