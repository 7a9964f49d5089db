using System;
using System.Runtime.InteropServices;
using Autodesk.Revit.Proxy.UI;
using Autodesk.Revit.Utility;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
  /// <summary>
  /// Provides a unique identifier for a dockable pane.
  /// </summary>
  public class DockablePaneId : GuidEnum
  {
    /// <summary>
    /// Converts a guid string to DockablePaneId.
    /// </summary>
    /// <param name="guidString">The string of a guid.</param>
    internal DockablePaneId(string guidString) : base(new DockablePaneIdProxy(guidString)) { }

    /// <summary>
    /// Constructs DockablePaneId.
    /// </summary>
    /// <param name="guid">
    /// The Guid of a dockable pane.
    /// </param>
    public DockablePaneId(Guid guid) : base(new DockablePaneIdProxy(guid)) { }

    /// <summary>
    /// The cast yields null when the proxy is not a DockablePaneIdProxy, so the base receives null.
    /// </summary>
    internal DockablePaneId(object proxy) : base(proxy as DockablePaneIdProxy) { }

    /// <summary>
    /// Equals operator.
    /// </summary>
    /// <param name="first">The first object.</param>
    /// <param name="second">The second object.</param>
    /// <returns>True if equal, false if not.</returns>
    public static bool operator ==(DockablePaneId first, DockablePaneId second)
    {
      // The object casts make these null checks bypass this operator and avoid recursion. Two null
      // ids compare equal, and a null id is never equal to a non-null one.
      if (null == (object)first)
        return null == (object)second;

      if (null == (object)second)
        return false;

      // Equality depends only on the Guid, so two separate instances made from the same Guid
      // compare equal.
      return first.Guid.Equals(second.Guid);
    }

    /// <summary>
    /// Not equals operator.
    /// </summary>
    /// <param name="first">The first object.</param>
    /// <param name="second">The second object.</param>
    /// <returns>True if not equal, false if they are equal.</returns>
    public static bool operator !=(DockablePaneId first, DockablePaneId second) => !(first == second);

    internal DockablePaneIdProxy getProxyAsDockablePaneIdProxy() { return base.getProxy() as DockablePaneIdProxy; }
  }
}
