/*
 * Wraps a dockable-frame focus proxy in event arguments and recovers it later with its exact type.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class DockableFrameFocusChangedEventArgs : RevitAPISingleEventArgs
{
  /// <summary>
  /// An argument of any other type reaches the base as null.
  /// </summary>
  internal DockableFrameFocusChangedEventArgs(object proxy)
    : base(proxy as DockableFrameFocusChangedEventArgsProxy)
  {
  }

  internal DockableFrameFocusChangedEventArgsProxy getProxyAsDockableFrameFocusChangedEventArgsProxy()
  {
    return getProxy() as DockableFrameFocusChangedEventArgsProxy;
  }
}
