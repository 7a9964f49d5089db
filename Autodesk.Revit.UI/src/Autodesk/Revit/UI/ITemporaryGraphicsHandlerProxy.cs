/*
 * Presents a native ITemporaryGraphicsHandlerNativeWrapper as a managed ITemporaryGraphicsHandler,
 * with the wrapper kept and released by the IExternalServerProxy base.
 */
using Autodesk.Revit.DB.ExternalService;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ITemporaryGraphicsHandlerProxy : IExternalServerProxy, ITemporaryGraphicsHandler
{
    /// <summary>
    /// A non-matching argument is passed to the base as null.
    /// </summary>
    internal ITemporaryGraphicsHandlerProxy(object pNativeWrapper)
        : base(pNativeWrapper as ITemporaryGraphicsHandlerNativeWrapper)
    {
    }

    internal ITemporaryGraphicsHandlerNativeWrapper getProxyAsITemporaryGraphicsHandlerBase()
    {
        return getProxy() as ITemporaryGraphicsHandlerNativeWrapper;
    }
}
