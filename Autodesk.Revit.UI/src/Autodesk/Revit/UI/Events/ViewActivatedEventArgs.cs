/*
 * View activation arguments pass their proxy to the post-document base and read it back with an as
 * cast.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public partial class ViewActivatedEventArgs : RevitAPIPostDocEventArgs
{
  internal ViewActivatedEventArgs(object proxy)
    : base(proxy as ViewActivatedEventArgsProxy)
  {
  }

  internal ViewActivatedEventArgsProxy getProxyAsViewActivatedEventArgsProxy()
  {
    return getProxy() as ViewActivatedEventArgsProxy;
  }
}
