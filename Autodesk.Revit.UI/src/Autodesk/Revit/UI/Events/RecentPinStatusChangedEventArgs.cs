/*
 * Internal arguments for recent pin status changes wrap a proxy that the base holds and this class
 * reads back typed.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

internal class RecentPinStatusChangedEventArgs : RevitAPISingleEventArgs
{
  internal RecentPinStatusChangedEventArgs(object proxy)
    : base(proxy as RecentPinStatusChangedEventArgsProxy)
  {
  }

  internal RecentPinStatusChangedEventArgsProxy getProxyAsRecentPinStatusChangedEventArgsProxy()
  {
    return getProxy() as RecentPinStatusChangedEventArgsProxy;
  }
}
