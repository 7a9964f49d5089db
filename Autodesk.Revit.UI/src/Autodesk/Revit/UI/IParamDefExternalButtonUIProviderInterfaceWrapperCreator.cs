/*
 * Registers a factory that turns managed IParamDefExternalButtonUIProvider objects into
 * IParamDefExternalButtonUIProviderManagedWrapper instances. create() builds the single creator,
 * and its private constructor adds it to MapOfManagedWrapperCreators under the interface type.
 * After that, createManagedWrapper wraps each matching object and returns null for anything else.
 */
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class IParamDefExternalButtonUIProviderInterfaceWrapperCreator : InterfaceManagedWrapperCreator
{
    /// <summary>
    /// Keeps the registered creator referenced; each call to create() builds and registers a new
    /// instance and overwrites this field.
    /// </summary>
    private static IParamDefExternalButtonUIProviderInterfaceWrapperCreator s_managedWrapperCreator;

    public static void create()
    {
        s_managedWrapperCreator = new IParamDefExternalButtonUIProviderInterfaceWrapperCreator();
    }

    public virtual ProxyInterfaceBase createManagedWrapper(object interfaceObject)
    {
        // Any object that does not implement the interface, null included, falls through to the
        // null return.
        if (interfaceObject is IParamDefExternalButtonUIProvider iParamDefExternalButtonUIProvider)
        {
            return new IParamDefExternalButtonUIProviderManagedWrapper(iParamDefExternalButtonUIProvider);
        }
        return null;
    }

    private IParamDefExternalButtonUIProviderInterfaceWrapperCreator()
    {
        MapOfManagedWrapperCreators.add(typeof(IParamDefExternalButtonUIProvider), this);
    }
}
