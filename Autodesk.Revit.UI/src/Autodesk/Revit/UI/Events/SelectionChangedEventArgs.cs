/*
 * Selection change arguments narrow the incoming proxy to its own type before the single-event
 * base stores it.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class SelectionChangedEventArgs : RevitAPISingleEventArgs
{
  internal SelectionChangedEventArgs(object proxy)
    : base(proxy as SelectionChangedEventArgsProxy)
  {
  }

  internal SelectionChangedEventArgsProxy getProxyAsSelectionChangedEventArgsProxy()
  {
    return getProxy() as SelectionChangedEventArgsProxy;
  }
}
