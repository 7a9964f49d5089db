/*
 * Registers a factory that wraps managed ITemporaryGraphicsHandler objects in
 * ITemporaryGraphicsHandlerManagedWrapper. create() builds the creator, whose private constructor
 * adds it to MapOfManagedWrapperCreators under typeof(ITemporaryGraphicsHandler).
 * createManagedWrapper wraps matching objects and returns null otherwise.
 */
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ITemporaryGraphicsHandlerInterfaceWrapperCreator : InterfaceManagedWrapperCreator
{
    /// <summary>
    /// Each create() call registers a new instance and keeps only the latest one here.
    /// </summary>
    private static ITemporaryGraphicsHandlerInterfaceWrapperCreator s_managedWrapperCreator;

    public static void create()
    {
        s_managedWrapperCreator = new ITemporaryGraphicsHandlerInterfaceWrapperCreator();
    }

    public virtual ProxyInterfaceBase createManagedWrapper(object interfaceObject)
    {
        if (interfaceObject is ITemporaryGraphicsHandler iTemporaryGraphicsHandler)
        {
            return new ITemporaryGraphicsHandlerManagedWrapper(iTemporaryGraphicsHandler);
        }
        return null;
    }

    private ITemporaryGraphicsHandlerInterfaceWrapperCreator()
    {
        MapOfManagedWrapperCreators.add(typeof(ITemporaryGraphicsHandler), this);
    }
}
