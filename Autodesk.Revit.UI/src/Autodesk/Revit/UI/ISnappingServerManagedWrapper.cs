/*
 * Relays FindSnaps calls from the proxy layer to a managed ISnappingServer stored in the
 * IExternalServerManagedWrapper base, after converting the data through Module1.
 */
using System;
using Autodesk.Revit.DB.ExternalService;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ISnappingServerManagedWrapper : IExternalServerManagedWrapper, ISnappingServerBase
{
    internal ISnappingServerManagedWrapper(ISnappingServer managedInstance)
        : base(managedInstance)
    {
    }

    public virtual void FindSnaps(SnappingServiceDataProxy snappingServiceData)
    {
        SnappingServiceData snappingServiceData2 = null;
        // The converted data starts as null, and FindSnaps receives whatever the conversion leaves
        // there; nothing is returned to the caller.
        Module1.SnappingServiceDataToPublic(snappingServiceData, ref snappingServiceData2);
        getManagedISnappingServer().FindSnaps(snappingServiceData2);
        GC.KeepAlive(this);
    }

    internal ISnappingServer getManagedISnappingServer()
    {
        // Gives null when the stored instance is not an ISnappingServer.
        return m_managedInstance as ISnappingServer;
    }
}
