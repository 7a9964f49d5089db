/*
 * Presents a native IViewSheetSetUIServerNativeWrapper as a managed IViewSheetSetUIServer, with
 * storage and release left to the IExternalServerProxy base.
 */
using Autodesk.Revit.DB.ExternalService;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class IViewSheetSetUIServerProxy : IExternalServerProxy, IViewSheetSetUIServer
{
    /// <summary>
    /// The base receives null if the argument is of another type.
    /// </summary>
    internal IViewSheetSetUIServerProxy(object pNativeWrapper)
        : base(pNativeWrapper as IViewSheetSetUIServerNativeWrapper)
    {
    }

    internal IViewSheetSetUIServerNativeWrapper getProxyAsIViewSheetSetUIServerBase()
    {
        return getProxy() as IViewSheetSetUIServerNativeWrapper;
    }
}
