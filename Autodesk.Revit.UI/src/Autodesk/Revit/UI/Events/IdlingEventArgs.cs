/*
 * Idling arguments hand their proxy to the pre-event base, and the getter casts the base's stored
 * proxy back.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class IdlingEventArgs : RevitAPIPreEventArgs
{
  internal IdlingEventArgs(object proxy)
    : base(proxy as IdlingEventArgsProxy)
  {
  }

  internal IdlingEventArgsProxy getProxyAsIdlingEventArgsProxy()
  {
    return getProxy() as IdlingEventArgsProxy;
  }
}
