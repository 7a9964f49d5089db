/*
 * Registers a factory that wraps managed IViewSheetSetUIServer objects in
 * IViewSheetSetUIServerManagedWrapper. create() builds the creator, which adds itself to
 * MapOfManagedWrapperCreators under typeof(IViewSheetSetUIServer). createManagedWrapper returns
 * null for objects that don't implement it.
 */
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class IViewSheetSetUIServerInterfaceWrapperCreator : InterfaceManagedWrapperCreator
{
    /// <summary>
    /// Calling create() again registers another instance and overwrites this reference.
    /// </summary>
    private static IViewSheetSetUIServerInterfaceWrapperCreator s_managedWrapperCreator;

    public static void create()
    {
        s_managedWrapperCreator = new IViewSheetSetUIServerInterfaceWrapperCreator();
    }

    public virtual ProxyInterfaceBase createManagedWrapper(object interfaceObject)
    {
        if (interfaceObject is IViewSheetSetUIServer iViewSheetSetUIServer)
        {
            return new IViewSheetSetUIServerManagedWrapper(iViewSheetSetUIServer);
        }
        return null;
    }

    private IViewSheetSetUIServerInterfaceWrapperCreator()
    {
        MapOfManagedWrapperCreators.add(typeof(IViewSheetSetUIServer), this);
    }
}
