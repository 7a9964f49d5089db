/*
 * Presents a native ISnappingServerNativeWrapper as a managed ISnappingServer, with storage and
 * release handled by the IExternalServerProxy base.
 */
using Autodesk.Revit.DB.ExternalService;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ISnappingServerProxy : IExternalServerProxy, ISnappingServer
{
    /// <summary>
    /// An argument of another type reaches the base as null.
    /// </summary>
    internal ISnappingServerProxy(object pNativeWrapper)
        : base(pNativeWrapper as ISnappingServerNativeWrapper)
    {
    }

    internal ISnappingServerNativeWrapper getProxyAsISnappingServerBase()
    {
        return getProxy() as ISnappingServerNativeWrapper;
    }
}
