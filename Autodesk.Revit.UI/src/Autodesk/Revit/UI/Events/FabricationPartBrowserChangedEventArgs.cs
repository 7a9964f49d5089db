/*
 * Carries a fabrication part browser proxy: the constructor narrows the incoming object, and the
 * getter narrows what the base returns.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class FabricationPartBrowserChangedEventArgs : RevitAPISingleEventArgs
{
  /// <summary>
  /// Input of any other type is passed on as null.
  /// </summary>
  internal FabricationPartBrowserChangedEventArgs(object proxy)
    : base(proxy as FabricationPartBrowserChangedEventArgsProxy)
  {
  }

  internal FabricationPartBrowserChangedEventArgsProxy getProxyAsFabricationPartBrowserChangedEventArgsProxy()
  {
    return getProxy() as FabricationPartBrowserChangedEventArgsProxy;
  }
}
