/*
 * Event arguments for external data manager changes, built from an untyped proxy that the base
 * class keeps.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class ExternalDataManagerChangedEventArgs : RevitAPISingleEventArgs
{
  internal ExternalDataManagerChangedEventArgs(object proxy)
    : base(proxy as ExternalDataManagerChangedEventArgsProxy)
  {
  }

  /// <summary>
  /// The as cast returns null instead of throwing when the types do not match.
  /// </summary>
  internal ExternalDataManagerChangedEventArgsProxy getProxyAsExternalDataManagerChangedEventArgsProxy()
  {
    return getProxy() as ExternalDataManagerChangedEventArgsProxy;
  }
}
