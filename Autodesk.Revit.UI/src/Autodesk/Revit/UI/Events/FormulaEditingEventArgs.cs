/*
 * Formula editing arguments derive from the pre-event base, storing the proxy there and exposing
 * it typed to internal callers.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class FormulaEditingEventArgs : RevitAPIPreEventArgs
{
  internal FormulaEditingEventArgs(object proxy)
    : base(proxy as FormulaEditingEventArgsProxy)
  {
  }

  internal FormulaEditingEventArgsProxy getProxyAsFormulaEditingEventArgsProxy()
  {
    return getProxy() as FormulaEditingEventArgsProxy;
  }
}
