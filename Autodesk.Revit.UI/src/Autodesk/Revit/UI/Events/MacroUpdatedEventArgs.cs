/*
 * Macro update arguments keep their proxy in the single-event base; the constructor and the getter
 * both use as, so mismatches become null.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class MacroUpdatedEventArgs : RevitAPISingleEventArgs
{
  internal MacroUpdatedEventArgs(object proxy)
    : base(proxy as MacroUpdatedEventArgsProxy)
  {
  }

  internal MacroUpdatedEventArgsProxy getProxyAsMacroUpdatedEventArgsProxy()
  {
    return getProxy() as MacroUpdatedEventArgsProxy;
  }
}
