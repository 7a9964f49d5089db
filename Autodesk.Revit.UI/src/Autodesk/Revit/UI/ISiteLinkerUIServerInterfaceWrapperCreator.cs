/*
 * Registers a factory that wraps managed ISiteLinkerUIServer objects in
 * ISiteLinkerUIServerManagedWrapper. create() builds the creator, whose private constructor adds
 * it to MapOfManagedWrapperCreators keyed by typeof(ISiteLinkerUIServer). createManagedWrapper
 * returns null for objects that don't implement that interface.
 */
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ISiteLinkerUIServerInterfaceWrapperCreator : InterfaceManagedWrapperCreator
{
    /// <summary>
    /// Holds the most recently created creator; calling create() again registers another instance.
    /// </summary>
    private static ISiteLinkerUIServerInterfaceWrapperCreator s_managedWrapperCreator;

    public static void create()
    {
        s_managedWrapperCreator = new ISiteLinkerUIServerInterfaceWrapperCreator();
    }

    public virtual ProxyInterfaceBase createManagedWrapper(object interfaceObject)
    {
        if (interfaceObject is ISiteLinkerUIServer iSiteLinkerUIServer)
        {
            return new ISiteLinkerUIServerManagedWrapper(iSiteLinkerUIServer);
        }
        return null;
    }

    private ISiteLinkerUIServerInterfaceWrapperCreator()
    {
        MapOfManagedWrapperCreators.add(typeof(ISiteLinkerUIServer), this);
    }
}
