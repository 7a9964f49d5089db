/*
 * Internal-only arguments for project visibility option changes, storing the cast proxy in the
 * base and returning it typed.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

internal class ProjectVisibilityOptionsChangedEventArgs : RevitAPISingleEventArgs
{
  /// <summary>
  /// Passing an unrelated object gives the base null.
  /// </summary>
  internal ProjectVisibilityOptionsChangedEventArgs(object proxy)
    : base(proxy as ProjectVisibilityOptionsChangedEventArgsProxy)
  {
  }

  internal ProjectVisibilityOptionsChangedEventArgsProxy getProxyAsProjectVisibilityOptionsChangedEventArgsProxy()
  {
    return getProxy() as ProjectVisibilityOptionsChangedEventArgsProxy;
  }
}
