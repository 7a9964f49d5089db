/*
 * Wraps proxy objects from Autodesk.Revit.Proxy.UI in public UI types. Each wrapper holds one
 * proxy in m_proxy, answers IsValidObject by reading the proxy's own flag, and disposes that proxy
 * when Dispose() is called. FileDialog, MenuItem, ContextMenu and DoubleClickOptions share one
 * disposal chain: Dispose() calls Dispose(bool), which calls OnDisposing or OnFinalizing, which
 * calls ReleaseUnmanagedResources. The three menu item kinds reuse MenuItem's storage and add a
 * typed accessor. Public constructors get their proxy from Module1 helpers, internal ones take an
 * existing proxy, and DockablePanes hands out fixed pane identifiers built from constant strings.
 */
using System;
using System.Runtime;
using System.Runtime.InteropServices;
using Autodesk.Revit;
using Autodesk.Revit.Proxy;
using Autodesk.Revit.Proxy.UI;
using Autodesk.Revit.Proxy.UI.Mechanical;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Mechanical;

namespace Autodesk.Revit.UI
{
	public class FileDialog : IDisposable
	{
		/// <summary>
		/// Set only by the constructor. It is null when the object passed in was not a
		/// FileDialogProxy, and reading IsValidObject then throws NullReferenceException.
		/// </summary>
		internal FileDialogProxy m_proxy;

		/// <summary>
		/// Internal, so a FileDialog can be created only inside this assembly from a proxy that
		/// already exists.
		/// </summary>
		internal FileDialog(object proxy)
		{
			// The "as" cast yields null instead of throwing when the proxy has another type.
			m_proxy = proxy as FileDialogProxy;
		}

		private void OnDisposing()
		{
			ReleaseUnmanagedResources(true);
		}

		private void OnFinalizing()
		{
			ReleaseUnmanagedResources(false);
		}

		/// <summary>
		/// Only the disposing path touches m_proxy; with false nothing is released. A null proxy is
		/// skipped by the null-conditional call.
		/// </summary>
		protected virtual void ReleaseUnmanagedResources([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				((IDisposable)m_proxy)?.Dispose();
			}
			// Keeps this wrapper reachable until the release has finished, so the collector cannot
			// reclaim it partway through the call.
			GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				// The wrapper keeps no validity flag of its own, so the result is whatever the
				// proxy reports at this moment.
				bool isValidObject = getProxyAsFileDialogProxy().IsValidObject;
				GC.KeepAlive(this);
				return isValidObject;
			}
		}

		internal FileDialogProxy getProxy() => m_proxy;

		/// <summary>
		/// Here it is the same as getProxy; the subclasses of MenuItem add accessors that cast the
		/// stored proxy to their own proxy types.
		/// </summary>
		internal FileDialogProxy getProxyAsFileDialogProxy() => getProxy();

		/// <summary>
		/// Dispose() passes true, which leads to the proxy's Dispose. False goes to OnFinalizing,
		/// which leaves the proxy alone.
		/// </summary>
		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				OnDisposing();
			}
			else
			{
				OnFinalizing();
			}
		}

		public void Dispose()
		{
			Dispose(disposing: true);
			// After an explicit dispose, this stops any later finalization from running the
			// cleanup a second time.
			GC.SuppressFinalize(this);
			GC.KeepAlive(this);
		}
	}

	/// <summary>
	/// Base for the command, submenu and separator items below, which all keep their proxy in this
	/// single m_proxy field typed as MenuItemProxy.
	/// </summary>
	public class MenuItem : IDisposable
	{
		internal MenuItemProxy m_proxy;

		internal MenuItem(object proxy)
		{
			// A subclass's proxy is kept only if it is also a MenuItemProxy; otherwise the field
			// is null.
			m_proxy = proxy as MenuItemProxy;
		}

		private void OnDisposing()
		{
			ReleaseUnmanagedResources(true);
		}

		private void OnFinalizing()
		{
			ReleaseUnmanagedResources(false);
		}

		protected virtual void ReleaseUnmanagedResources([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				((IDisposable)m_proxy)?.Dispose();
			}
			GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				bool isValidObject = getProxyAsMenuItemProxy().IsValidObject;
				GC.KeepAlive(this);
				return isValidObject;
			}
		}

		internal MenuItemProxy getProxy() => m_proxy;

		internal MenuItemProxy getProxyAsMenuItemProxy() => getProxy();

		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				OnDisposing();
			}
			else
			{
				OnFinalizing();
			}
		}

		public void Dispose()
		{
			Dispose(disposing: true);
			GC.SuppressFinalize(this);
			GC.KeepAlive(this);
		}
	}

	public class CommandMenuItem : MenuItem
	{
		internal CommandMenuItem(object proxy)
			: base(proxy as CommandMenuItemProxy)
		{
		}

		/// <summary>
		/// The proxy comes from Module1.mpi, which is given the three strings exactly as the caller
		/// passed them.
		/// </summary>
		public CommandMenuItem(string name, string className, string assemblyName)
			: base(Module1.mpi(name, className, assemblyName))
		{
		}

		/// <summary>
		/// Returns null when the stored proxy is not a CommandMenuItemProxy, for example when
		/// m_proxy is null.
		/// </summary>
		internal CommandMenuItemProxy getProxyAsCommandMenuItemProxy() => (object)getProxy() as CommandMenuItemProxy;
	}

	public class SubMenuItem : MenuItem
	{
		internal SubMenuItem(object proxy)
			: base(proxy as SubMenuItemProxy)
		{
		}

		/// <summary>
		/// The ContextMenu wrapper itself, not its proxy, is passed on to Module1.mpl.
		/// </summary>
		public SubMenuItem(string name, ContextMenu subMenu)
			: base(Module1.mpl(name, subMenu))
		{
		}

		internal SubMenuItemProxy getProxyAsSubMenuItemProxy() => (object)getProxy() as SubMenuItemProxy;
	}

	public class SeparatorItem : MenuItem
	{
		internal SeparatorItem(object proxy)
			: base(proxy as SeparatorItemProxy)
		{
		}

		/// <summary>
		/// Takes no arguments; its proxy comes from Module1.mpo.
		/// </summary>
		public SeparatorItem()
			: base(Module1.mpo())
		{
		}

		internal SeparatorItemProxy getProxyAsSeparatorItemProxy() => (object)getProxy() as SeparatorItemProxy;
	}

	public class ContextMenu : IDisposable
	{
		internal ContextMenuProxy m_proxy;

		internal ContextMenu(object proxy)
		{
			m_proxy = proxy as ContextMenuProxy;
		}

		/// <summary>
		/// Unlike the other wrappers in this file, it has a public parameterless constructor that
		/// gets a new proxy from Module1.mpr. A caller can therefore build a menu here and pass it
		/// to SubMenuItem.
		/// </summary>
		public ContextMenu()
		{
			m_proxy = Module1.mpr();
			GC.KeepAlive(this);
		}

		private void OnDisposing()
		{
			ReleaseUnmanagedResources(true);
		}

		private void OnFinalizing()
		{
			ReleaseUnmanagedResources(false);
		}

		protected virtual void ReleaseUnmanagedResources([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				((IDisposable)m_proxy)?.Dispose();
			}
			GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				bool isValidObject = getProxyAsContextMenuProxy().IsValidObject;
				GC.KeepAlive(this);
				return isValidObject;
			}
		}

		internal ContextMenuProxy getProxy() => m_proxy;

		internal ContextMenuProxy getProxyAsContextMenuProxy() => getProxy();

		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				OnDisposing();
			}
			else
			{
				OnFinalizing();
			}
		}

		public void Dispose()
		{
			Dispose(disposing: true);
			GC.SuppressFinalize(this);
			GC.KeepAlive(this);
		}
	}

	public static class DockablePanes
	{
		/// <summary>
		/// Each property builds a new DockablePaneId from a constant string on every read, so two
		/// reads return separate instances. Whether they compare equal depends on DockablePaneId's
		/// own equality.
		/// </summary>
		public static class BuiltInDockablePanes
		{
			public static DockablePaneId ContentDelivery => new DockablePaneId("0x8e0858a8, 0xd479, 0x4816, 0xa7, 0x13, 0xe3, 0xaf, 0x24, 0x4c, 0x3e, 0x4f");

			public static DockablePaneId ElementView => new DockablePaneId("0x5f66a42b, 0xc1d2, 0x492f, 0xb3, 0x3d, 0x18, 0x17, 0xf0, 0x5b, 0x6d, 0x6d");

			public static DockablePaneId FabricationPartBrowser => new DockablePaneId("0xd93b70b5, 0xd3e5, 0x400d, 0x99, 0x8e, 0x1, 0x27, 0x77, 0xd9, 0x32, 0x5a");

			public static DockablePaneId HostByLinkNavigator => new DockablePaneId("0x1e9103f5, 0x11, 0x48b2, 0x87, 0x11, 0x31, 0x1a, 0xea, 0x43, 0xb4, 0x9e");

			public static DockablePaneId PnIdModelerBrowser => new DockablePaneId("0x88f34112, 0xff0a, 0x4f8f, 0x81, 0x2f, 0xfd, 0xa9, 0xaa, 0xcc, 0x70, 0xd7");

			public static DockablePaneId ProjectBrowser => new DockablePaneId("0xa0e2c059, 0xd2, 0x4c76, 0x91, 0xb0, 0x3b, 0xc7, 0xc6, 0xd3, 0x40, 0xb2");

			public static DockablePaneId PropertiesPalette => new DockablePaneId("0x26adc649, 0xbac2, 0x4df6, 0x84, 0x5b, 0x8a, 0xe, 0xfc, 0xf4, 0x96, 0x70");

			public static DockablePaneId RebarBrowser => new DockablePaneId("0xfda69a57, 0x1e3f, 0x4e59, 0xb1, 0x94, 0x1, 0x39, 0xfc, 0xbb, 0xf4, 0x53");

			public static DockablePaneId SharedViews => new DockablePaneId("0x534b6dbb, 0x1ffe, 0x426e, 0xaf, 0x85, 0x9d, 0x73, 0x85, 0x93, 0xd1, 0xf4");

			public static DockablePaneId SystemNavigator => new DockablePaneId("0x9ebc3585, 0x452c, 0x4e36, 0x8c, 0xdc, 0xcd, 0x61, 0xa8, 0xe, 0x6a, 0xf7");

			public static DockablePaneId ViewBrowser => new DockablePaneId("0x8a36ab57, 0xf45b, 0x4e83, 0xbf, 0xa0, 0xfb, 0xc3, 0xac, 0xf4, 0x01, 0xef");
		}
	}
	/// <summary>
	/// Has only an internal constructor, so instances are made only inside this assembly from an
	/// existing DoubleClickOptionsProxy. Disposal works the same way as FileDialog.
	/// </summary>
	public class DoubleClickOptions : IDisposable
	{
		internal DoubleClickOptionsProxy m_proxy;

		internal DoubleClickOptions(object proxy)
		{
			m_proxy = proxy as DoubleClickOptionsProxy;
		}

		private void OnDisposing()
		{
			ReleaseUnmanagedResources(true);
		}

		private void OnFinalizing()
		{
			ReleaseUnmanagedResources(false);
		}

		protected virtual void ReleaseUnmanagedResources([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				((IDisposable)m_proxy)?.Dispose();
			}
			GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				bool isValidObject = getProxyAsDoubleClickOptionsProxy().IsValidObject;
				GC.KeepAlive(this);
				return isValidObject;
			}
		}

		internal DoubleClickOptionsProxy getProxy() => m_proxy;

		internal DoubleClickOptionsProxy getProxyAsDoubleClickOptionsProxy() => getProxy();

		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				OnDisposing();
			}
			else
			{
				OnFinalizing();
			}
		}

		public void Dispose()
		{
			Dispose(disposing: true);
			GC.SuppressFinalize(this);
			GC.KeepAlive(this);
		}
	}
}
