/*
 * Arguments raised before a view activates use the pre-document base; the getter returns null when
 * the base's proxy is another type.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class ViewActivatingEventArgs : RevitAPIPreDocEventArgs
{
  internal ViewActivatingEventArgs(object proxy)
    : base(proxy as ViewActivatingEventArgsProxy)
  {
  }

  internal ViewActivatingEventArgsProxy getProxyAsViewActivatingEventArgsProxy()
  {
    return getProxy() as ViewActivatingEventArgsProxy;
  }
}
