/*
 * Factory that wraps managed IContextMenuCreator objects for the proxy layer. create() builds the
 * instance, whose private constructor registers it in MapOfManagedWrapperCreators under the
 * IContextMenuCreator type, so create() must run before that map can supply it.
 */
using Autodesk.Revit.Proxy.UI;

namespace Autodesk.Revit.UI
{
	internal class IContextMenuCreatorInterfaceWrapperCreator : InterfaceManagedWrapperCreator
	{
		private static IContextMenuCreatorInterfaceWrapperCreator s_managedWrapperCreator;

		public static void create()
		{
			s_managedWrapperCreator = new IContextMenuCreatorInterfaceWrapperCreator();
		}

		public virtual ProxyInterfaceBase createManagedWrapper(object interfaceObject)
		{
			IContextMenuCreatorManagedWrapper result;
			// Any other object, null included, gives null rather than an exception.
			if (interfaceObject is IContextMenuCreator managedInstance)
			{
				result = new IContextMenuCreatorManagedWrapper(managedInstance);
			}
			else
			{
				result = null;
			}
			return result;
		}

		private IContextMenuCreatorInterfaceWrapperCreator()
		{
			MapOfManagedWrapperCreators.add(typeof(IContextMenuCreator), this);
		}
	}
}
