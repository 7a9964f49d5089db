/*
 * Internal arguments for user interface option changes wrap a proxy in the base and offer a typed
 * accessor for it.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

internal class UserInterfaceOptionsChangedEventArgs : RevitAPISingleEventArgs
{
  internal UserInterfaceOptionsChangedEventArgs(object proxy)
    : base(proxy as UserInterfaceOptionsChangedEventArgsProxy)
  {
  }

  internal UserInterfaceOptionsChangedEventArgsProxy getProxyAsUserInterfaceOptionsChangedEventArgsProxy()
  {
    return getProxy() as UserInterfaceOptionsChangedEventArgsProxy;
  }
}
