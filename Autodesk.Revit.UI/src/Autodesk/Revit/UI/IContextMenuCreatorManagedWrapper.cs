/*
 * Adapts a managed IContextMenuCreator to the proxy-side IContextMenuCreatorBase so that the proxy
 * layer can ask it to build a context menu.
 */
using Autodesk.Revit.Proxy.UI;

using System;

namespace Autodesk.Revit.UI
{
	internal class IContextMenuCreatorManagedWrapper : IContextMenuCreatorBase
	{
		protected IContextMenuCreator m_managedInstance;

		internal IContextMenuCreatorManagedWrapper(IContextMenuCreator managedInstance)
		{
			m_managedInstance = managedInstance;
		}

		public virtual void BuildContextMenu(ContextMenuProxy menu)
		{
			ContextMenu menu2 = null;
			// The proxy menu is converted into a ContextMenu through the ref argument before the
			// managed creator fills it.
			Module1.ConvertProxyToContextMenu(menu, ref menu2);
			m_managedInstance.BuildContextMenu(menu2);
			GC.KeepAlive(this);
		}

		internal IContextMenuCreator getManagedIContextMenuCreator()
		{
			return m_managedInstance;
		}
	}
}
