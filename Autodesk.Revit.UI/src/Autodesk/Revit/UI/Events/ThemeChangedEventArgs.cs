/*
 * Theme change arguments store a typed proxy in the base; the getter returns null if the stored
 * object is another type.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class ThemeChangedEventArgs : RevitAPISingleEventArgs
{
  internal ThemeChangedEventArgs(object proxy)
    : base(proxy as ThemeChangedEventArgsProxy)
  {
  }

  internal ThemeChangedEventArgsProxy getProxyAsThemeChangedEventArgsProxy()
  {
    return getProxy() as ThemeChangedEventArgsProxy;
  }
}
