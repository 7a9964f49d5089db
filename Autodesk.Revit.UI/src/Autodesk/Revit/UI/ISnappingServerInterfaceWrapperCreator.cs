/*
 * Registers a factory that wraps managed ISnappingServer objects in ISnappingServerManagedWrapper.
 * create() constructs the creator, which adds itself to MapOfManagedWrapperCreators under
 * typeof(ISnappingServer). createManagedWrapper returns null for objects that don't match.
 */
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ISnappingServerInterfaceWrapperCreator : InterfaceManagedWrapperCreator
{
    /// <summary>
    /// Calling create() again replaces this field and registers a fresh instance.
    /// </summary>
    private static ISnappingServerInterfaceWrapperCreator s_managedWrapperCreator;

    public static void create()
    {
        s_managedWrapperCreator = new ISnappingServerInterfaceWrapperCreator();
    }

    public virtual ProxyInterfaceBase createManagedWrapper(object interfaceObject)
    {
        if (interfaceObject is ISnappingServer iSnappingServer)
        {
            return new ISnappingServerManagedWrapper(iSnappingServer);
        }
        return null;
    }

    private ISnappingServerInterfaceWrapperCreator()
    {
        MapOfManagedWrapperCreators.add(typeof(ISnappingServer), this);
    }
}
