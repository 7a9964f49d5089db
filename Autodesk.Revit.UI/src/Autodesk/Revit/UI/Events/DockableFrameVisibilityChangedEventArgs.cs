/*
 * Passes a visibility-change proxy to the single-event base and casts it back when internal code
 * needs it typed.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public partial class DockableFrameVisibilityChangedEventArgs : RevitAPISingleEventArgs
{
  internal DockableFrameVisibilityChangedEventArgs(object proxy)
    : base(proxy as DockableFrameVisibilityChangedEventArgsProxy)
  {
  }

  internal DockableFrameVisibilityChangedEventArgsProxy getProxyAsDockableFrameVisibilityChangedEventArgsProxy()
  {
    // Yields null if the stored proxy is not this type.
    return getProxy() as DockableFrameVisibilityChangedEventArgsProxy;
  }
}
