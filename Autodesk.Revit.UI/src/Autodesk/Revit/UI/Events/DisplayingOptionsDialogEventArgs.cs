using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

/// <summary>Passes data to the handler for the Revit DisplayingOptionsDialog event before the operation is done.</summary>
public class DisplayingOptionsDialogEventArgs : RevitAPIPreEventArgs
{
    /// <summary>Returns the number of ::ISettingsPageData objects that will be registered with the dialog object.</summary>
    public unsafe int PagesCount
    {
        get
        {
            // Sums the pages on the native property sheet and those added through
            // TabbedDialogExtension. For example, 6 native pages plus 2 added gives 8.
            int result = (int)Module1.nlm((APropertySheet*)Module1.nlh((global::DisplayingOptionsDialogEventArgs*)getProxyAsDisplayingOptionsDialogEventArgsProxy().getNativeObjectAsDisplayingOptionsDialogEventArgs())) + TabbedDialogExtension.count();
            // Keeps this object reachable until the native calls above have returned.
            GC.KeepAlive(this);
            return result;
        }
    }

    internal DisplayingOptionsDialogEventArgs(object proxy)
        : base(proxy as DisplayingOptionsDialogEventArgsProxy)
    {
    }

    internal DisplayingOptionsDialogEventArgsProxy getProxyAsDisplayingOptionsDialogEventArgsProxy()
    {
        return base.getProxy() as DisplayingOptionsDialogEventArgsProxy;
    }
}
