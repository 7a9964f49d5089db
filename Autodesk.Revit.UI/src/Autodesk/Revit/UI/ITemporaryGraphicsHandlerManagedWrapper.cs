/*
 * Relays click notifications from the proxy layer to a managed ITemporaryGraphicsHandler held in
 * the IExternalServerManagedWrapper base.
 */
using System;
using Autodesk.Revit.DB.ExternalService;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ITemporaryGraphicsHandlerManagedWrapper : IExternalServerManagedWrapper, ITemporaryGraphicsHandlerBase
{
    internal ITemporaryGraphicsHandlerManagedWrapper(ITemporaryGraphicsHandler managedInstance)
        : base(managedInstance)
    {
    }

    public virtual void OnClick(TemporaryGraphicsCommandDataProxy data)
    {
        TemporaryGraphicsCommandData data2 = null;
        // The proxy data is turned into a TemporaryGraphicsCommandData local that starts as null;
        // OnClick receives it as left by the conversion and returns nothing.
        Module1.TemporaryGraphicsCommandDataToPublic(data, ref data2);
        getManagedITemporaryGraphicsHandler().OnClick(data2);
        GC.KeepAlive(this);
    }

    internal ITemporaryGraphicsHandler getManagedITemporaryGraphicsHandler()
    {
        // Gives null if the stored instance is not an ITemporaryGraphicsHandler, which would make
        // OnClick above throw.
        return m_managedInstance as ITemporaryGraphicsHandler;
    }
}
