using System;
using System.Runtime.InteropServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExternalService;
using Autodesk.Revit.Proxy;
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
using Autodesk.Revit.Proxy.UI.Electrical;
using Autodesk.Revit.Proxy.UI.Mechanical;

namespace Autodesk.Revit.UI.Mechanical
{
	/// <summary>
	/// Managed view of the duct pressure-drop settings data. It owns the proxy it holds and
	/// disposes it on Dispose(true).
	/// </summary>
	public class DuctFittingAndAccessoryPressureDropUIData : global::System.IDisposable
	{
		internal Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy m_proxy;

		/// <summary>
		/// The `as` cast leaves m_proxy null if the object is of another type. Members that use the
		/// proxy, such as IsValidObject, then throw NullReferenceException.
		/// </summary>
		internal DuctFittingAndAccessoryPressureDropUIData(object proxy) : base()
		{
			m_proxy = proxy as Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy;
		}

		private void ReleaseOnDispose()
		{
			ReleaseUnmanagedResources(true);
		}

		private void ReleaseOnFinalize()
		{
			ReleaseUnmanagedResources(false);
		}

		/// <summary>
		/// When disposing is false, the proxy is never touched. Other managed objects may already
		/// have been finalized, so only a real Dispose call releases the proxy.
		/// </summary>
		protected virtual void ReleaseUnmanagedResources([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			// The proxy is read into a local first so the null check and the call see the same
			// reference.
			if (disposing) {
				var proxy = m_proxy;
				if (proxy != null) {
					proxy.Dispose();
				}
			}
			// Keeps this wrapper reachable until release finishes, so it cannot be collected while
			// the proxy is still in use.
			global::System.GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			// U1 marshals the bool as one byte to match a native one-byte bool.
			[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
			get
			{
				// Asks the native side whether the object it wraps is still alive. This can be
				// false even when the managed wrapper still exists.
				bool ret = getProxyAsDuctFittingAndAccessoryPressureDropUIDataProxy().IsValidObject;
				// Keeps this wrapper alive until after the native query returns, so collection
				// cannot cut the call short.
				global::System.GC.KeepAlive(this);
				return ret;
			}
		}

		internal Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy getProxy()
		{
			return m_proxy;
		}

		internal Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy getProxyAsDuctFittingAndAccessoryPressureDropUIDataProxy()
		{
			return getProxy();
		}

		/// <summary>
		/// Routes to the release path. Only the true branch frees the proxy.
		/// </summary>
		protected virtual void Dispose([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			if (disposing) {
				ReleaseOnDispose();
			} else {
				ReleaseOnFinalize();
			}
		}

		/// <summary>
		/// Disposes the proxy, then suppresses finalization, because there is nothing left for a
		/// finalizer to release.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			global::System.GC.SuppressFinalize(this);
			global::System.GC.KeepAlive(this);
		}
	} // end of class DuctFittingAndAccessoryPressureDropUIData
} // end of namespace Autodesk.Revit.UI.Mechanical

namespace Autodesk.Revit.UI
{
	/// <summary>
	/// Same ownership rules as the other proxy wrappers: it holds one proxy and releases it only
	/// through Dispose.
	/// </summary>
	public class ExternalCommandsData : global::System.IDisposable
	{
		internal Autodesk.Revit.Proxy.UI.ExternalCommandsDataProxy m_proxy;

		/// <summary>
		/// A proxy of the wrong type leaves m_proxy null.
		/// </summary>
		internal ExternalCommandsData(object proxy) : base()
		{
			m_proxy = proxy as Autodesk.Revit.Proxy.UI.ExternalCommandsDataProxy;
		}

		private void ReleaseOnDispose()
		{
			ReleaseUnmanagedResources(true);
		}

		private void ReleaseOnFinalize()
		{
			ReleaseUnmanagedResources(false);
		}

		/// <summary>
		/// Only the dispose path releases the proxy. The finalizer path only keeps this object
		/// reachable.
		/// </summary>
		protected virtual void ReleaseUnmanagedResources([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			if (disposing) {
				var proxy = m_proxy;
				if (proxy != null) {
					proxy.Dispose();
				}
			}
			global::System.GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
			get
			{
				// Throws NullReferenceException if construction received a proxy of another type.
				bool ret = getProxyAsExternalCommandsDataProxy().IsValidObject;
				global::System.GC.KeepAlive(this);
				return ret;
			}
		}

		internal Autodesk.Revit.Proxy.UI.ExternalCommandsDataProxy getProxy()
		{
			return m_proxy;
		}

		internal Autodesk.Revit.Proxy.UI.ExternalCommandsDataProxy getProxyAsExternalCommandsDataProxy()
		{
			return getProxy();
		}

		protected virtual void Dispose([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			if (disposing) {
				ReleaseOnDispose();
			} else {
				ReleaseOnFinalize();
			}
		}

		/// <summary>
		/// Dispose(true) runs before SuppressFinalize so the proxy is released first.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			global::System.GC.SuppressFinalize(this);
			global::System.GC.KeepAlive(this);
		}
	} // end of class ExternalCommandsData
} // end of namespace Autodesk.Revit.UI

namespace Autodesk.Revit.UI
{
	/// <summary>
	/// Wraps the arguments passed while a family instance is being placed. The held proxy is
	/// released on Dispose.
	/// </summary>
	public class FamilyInstancePlacingArgs : global::System.IDisposable
	{
		internal Autodesk.Revit.Proxy.UI.FamilyInstancePlacingArgsProxy m_proxy;

		/// <summary>
		/// The `as` cast gives null for a mismatched type, and later member access then fails.
		/// </summary>
		internal FamilyInstancePlacingArgs(object proxy) : base()
		{
			m_proxy = proxy as Autodesk.Revit.Proxy.UI.FamilyInstancePlacingArgsProxy;
		}

		private void ReleaseOnDispose()
		{
			ReleaseUnmanagedResources(true);
		}

		private void ReleaseOnFinalize()
		{
			ReleaseUnmanagedResources(false);
		}

		/// <summary>
		/// Finalization does not release the proxy. Call Dispose to free it promptly.
		/// </summary>
		protected virtual void ReleaseUnmanagedResources([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			if (disposing) {
				var proxy = m_proxy;
				if (proxy != null) {
					proxy.Dispose();
				}
			}
			global::System.GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
			get
			{
				// The wrapped native object may already be gone, so check this before using the
				// arguments.
				bool ret = getProxyAsFamilyInstancePlacingArgsProxy().IsValidObject;
				global::System.GC.KeepAlive(this);
				return ret;
			}
		}

		internal Autodesk.Revit.Proxy.UI.FamilyInstancePlacingArgsProxy getProxy()
		{
			return m_proxy;
		}

		internal Autodesk.Revit.Proxy.UI.FamilyInstancePlacingArgsProxy getProxyAsFamilyInstancePlacingArgsProxy()
		{
			return getProxy();
		}

		protected virtual void Dispose([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			if (disposing) {
				ReleaseOnDispose();
			} else {
				ReleaseOnFinalize();
			}
		}

		/// <summary>
		/// Release first, then stop finalization. KeepAlive holds the wrapper until both are done.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			global::System.GC.SuppressFinalize(this);
			global::System.GC.KeepAlive(this);
		}
	} // end of class FamilyInstancePlacingArgs
} // end of namespace Autodesk.Revit.UI

namespace Autodesk.Revit.UI
{
	/// <summary>
	/// Internal wrapper with the same dispose pattern as the public data wrappers.
	/// </summary>
	internal class FedRampSupportService : global::System.IDisposable
	{
		internal Autodesk.Revit.Proxy.UI.FedRampSupportServiceProxy m_proxy;

		/// <summary>
		/// A non-matching proxy type leaves m_proxy null.
		/// </summary>
		internal FedRampSupportService(object proxy) : base()
		{
			m_proxy = proxy as Autodesk.Revit.Proxy.UI.FedRampSupportServiceProxy;
		}

		private void ReleaseOnDispose()
		{
			ReleaseUnmanagedResources(true);
		}

		private void ReleaseOnFinalize()
		{
			ReleaseUnmanagedResources(false);
		}

		/// <summary>
		/// The proxy is released only when disposing is true.
		/// </summary>
		protected virtual void ReleaseUnmanagedResources([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			if (disposing) {
				var proxy = m_proxy;
				if (proxy != null) {
					proxy.Dispose();
				}
			}
			global::System.GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
			get
			{
				// Fails with NullReferenceException when m_proxy is null.
				bool ret = getProxyAsFedRampSupportServiceProxy().IsValidObject;
				global::System.GC.KeepAlive(this);
				return ret;
			}
		}

		internal Autodesk.Revit.Proxy.UI.FedRampSupportServiceProxy getProxy()
		{
			return m_proxy;
		}

		internal Autodesk.Revit.Proxy.UI.FedRampSupportServiceProxy getProxyAsFedRampSupportServiceProxy()
		{
			return getProxy();
		}

		protected virtual void Dispose([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			if (disposing) {
				ReleaseOnDispose();
			} else {
				ReleaseOnFinalize();
			}
		}

		/// <summary>
		/// Releases the proxy and suppresses finalization, in that order.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			global::System.GC.SuppressFinalize(this);
			global::System.GC.KeepAlive(this);
		}
	} // end of class FedRampSupportService
} // end of namespace Autodesk.Revit.UI

namespace Autodesk.Revit.UI
{
	/// <summary>
	/// Provides a modal dialog for selecting file names.
	/// </summary>
	public class FileSaveDialog : FileDialog
	{
		/// <summary>
		/// Used when a native proxy already exists. If the object is not a FileSaveDialogProxy, the
		/// `as` cast passes null to the base class.
		/// </summary>
		internal FileSaveDialog(object proxy) : base(proxy as Autodesk.Revit.Proxy.UI.FileSaveDialogProxy)
		{
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="filter">File types filter for this dialog instance. For example, "Text File (*.txt)|*.txt|VBScript (*.vbs)|*.vbs".</param>
		public FileSaveDialog(string filter) : base(global::Module1.CreateFileSaveDialogProxy(filter))
		{
		}

		/// <summary>
		/// Returns null if the stored proxy is some other FileDialog proxy type.
		/// </summary>
		internal Autodesk.Revit.Proxy.UI.FileSaveDialogProxy getProxyAsFileSaveDialogProxy()
		{
			return getProxy() as Autodesk.Revit.Proxy.UI.FileSaveDialogProxy;
		}
	} // end of class FileSaveDialog
} // end of namespace Autodesk.Revit.UI

namespace Autodesk.Revit.UI
{
	/// <summary>
	/// Provides a modal dialog for manipulating View filters in a document.
	/// </summary>
	public class FilterDialog : global::System.IDisposable
	{
		/// <summary>
		/// The proxy is set either from an existing native object or by one of the document-based
		/// constructors.
		/// </summary>
		internal Autodesk.Revit.Proxy.UI.FilterDialogProxy m_proxy;

		internal FilterDialog(object proxy) : base()
		{
			m_proxy = proxy as Autodesk.Revit.Proxy.UI.FilterDialogProxy;
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="doc">Input Document instance that will be used to display the dialog and make filter changes.</param>
		/// <param name="name">When the dialog is shown, the given filter will be selected in the dialog, according to the name of the filter.</param>
		public FilterDialog(Autodesk.Revit.DB.Document doc, string name) : base()
		{
			// The dialog is bound to the document and to the filter whose name is given.
			m_proxy = global::Module1.CreateFilterDialogProxy(doc, name);
			// Keeps the new wrapper reachable until the proxy field has been assigned.
			global::System.GC.KeepAlive(this);
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="doc">Input Document instance that will be used to display the dialog and make filter changes.</param>
		/// <param name="filterToSelect">When the dialog is shown, the given filter will be selected in the dialog.</param>
		public FilterDialog(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.ElementId filterToSelect) : base()
		{
			// Selects the filter by element id instead of by name.
			m_proxy = global::Module1.CreateFilterDialogProxy(doc, filterToSelect);
			global::System.GC.KeepAlive(this);
		}

		private void ReleaseOnDispose()
		{
			ReleaseUnmanagedResources(true);
		}

		private void ReleaseOnFinalize()
		{
			ReleaseUnmanagedResources(false);
		}

		/// <summary>
		/// The dispose path frees the proxy. The finalize path leaves it alone.
		/// </summary>
		protected virtual void ReleaseUnmanagedResources([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			if (disposing) {
				var proxy = m_proxy;
				if (proxy != null) {
					proxy.Dispose();
				}
			}
			global::System.GC.KeepAlive(this);
		}

		public bool IsValidObject
		{
			[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
			get
			{
				// Reports whether the native dialog object is still valid. A disposed or
				// mismatched proxy makes this throw or return false.
				bool ret = getProxyAsFilterDialogProxy().IsValidObject;
				global::System.GC.KeepAlive(this);
				return ret;
			}
		}

		internal Autodesk.Revit.Proxy.UI.FilterDialogProxy getProxy()
		{
			return m_proxy;
		}

		internal Autodesk.Revit.Proxy.UI.FilterDialogProxy getProxyAsFilterDialogProxy()
		{
			return getProxy();
		}

		protected virtual void Dispose([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			if (disposing) {
				ReleaseOnDispose();
			} else {
				ReleaseOnFinalize();
			}
		}

		/// <summary>
		/// Releases the dialog's proxy and suppresses finalization.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			global::System.GC.SuppressFinalize(this);
			global::System.GC.KeepAlive(this);
		}
	} // end of class FilterDialog
} // end of namespace Autodesk.Revit.UI

namespace Autodesk.Revit.UI
{
	internal partial class ICustomFieldEditPropertiesServerProxy : Autodesk.Revit.DB.ExternalService.IExternalServerProxy, global::Autodesk.Revit.UI.ICustomFieldEditPropertiesServer
	{
		/// <summary>
		/// Adapts a native server wrapper so it can be used as the public server interface. The
		/// `as` cast passes null to the base class for other types.
		/// </summary>
		internal ICustomFieldEditPropertiesServerProxy(object pNativeWrapper) : base(pNativeWrapper as Autodesk.Revit.Proxy.UI.ICustomFieldEditPropertiesServerNativeWrapper)
		{
		}

		internal Autodesk.Revit.Proxy.UI.ICustomFieldEditPropertiesServerNativeWrapper getProxyAsICustomFieldEditPropertiesServerBase()
		{
			return getProxy() as Autodesk.Revit.Proxy.UI.ICustomFieldEditPropertiesServerNativeWrapper;
		}
	} // end of class ICustomFieldEditPropertiesServerProxy

	/// <summary>
	/// Exposes a managed add-in server to the native host. Every call is forwarded to the managed
	/// instance given at construction.
	/// </summary>
	internal class ICustomFieldEditPropertiesServerManagedWrapper : Autodesk.Revit.DB.ExternalService.IExternalServerManagedWrapper, Autodesk.Revit.Proxy.UI.ICustomFieldEditPropertiesServerBase
	{
		internal ICustomFieldEditPropertiesServerManagedWrapper(global::Autodesk.Revit.UI.ICustomFieldEditPropertiesServer managedInstance) : base(managedInstance)
		{
		}

		/// <summary>
		/// Identifier of the GUID which exists on the server and corresponds to the client that should respond to edit custom fields calls.
		/// </summary>
		public virtual System.Guid GetCustomFieldServerId()
		{
			// Guid is a value type, so the add-in's value is copied into the return.
			var ret = getManagedICustomFieldEditPropertiesServer().GetCustomFieldServerId();
			System.Guid retToSend = default(System.Guid);
			retToSend = ret;
			global::System.GC.KeepAlive(this);
			return retToSend;
		}

		/// <summary>
		/// This method will be called to allow the client to edit the properties of a custom field
		/// provided when the client was launched.
		/// </summary>
		/// <param name="customFieldPropertiesToBeEdited">
		/// Specifies the information about the properties of a custom field that is to be edited.
		/// </param>
		/// <param name="scheduleField">
		/// Specifies the information about the properties of a custom field within a schedule.
		/// </param>
		/// <param name="parentWindowHandle">
		/// Specifies the parent window that should be considered when launching an edit field window. This will be the parent window of the schedule window.
		/// This should be used when launching a new window to allow the window to have the same parent window as the schedule.
		/// </param>
		/// <returns>
		/// Returns the new properties if the edit properties was successful.
		/// </returns>
		public virtual Autodesk.Revit.Proxy.DB.ICustomFieldPropertiesBase EditProperties(Autodesk.Revit.Proxy.DB.ICustomFieldPropertiesBase customFieldPropertiesToBeEdited, Autodesk.Revit.Proxy.DB.ScheduleFieldProxy scheduleField, global::System.IntPtr parentWindowHandle)
		{
			// Order matters: native proxy arguments are converted to public types before the
			// add-in is called, and the add-in's result is converted back afterward.
			var arg1 = customFieldPropertiesToBeEdited;
			var arg2 = scheduleField;
			var arg3 = parentWindowHandle;
			Autodesk.Revit.Proxy.DB.ICustomFieldPropertiesBase ret = null;
			Autodesk.Revit.DB.ScheduleField marg2 = null;
			ret = null;
			Autodesk.Revit.DB.ICustomFieldProperties marg1 = null;
			// marg1 starts as null and is filled by the conversion. It stays null if the
			// conversion produces nothing.
			global::Module1.ConvertCustomFieldPropertiesToPublic(arg1, ref marg1);
			marg2 = null;
			global::Module1.ConvertProxyToScheduleField(arg2, ref marg2);
			var arg3ToSend = default(global::System.IntPtr);
			arg3ToSend = arg3;
			// The window handle is passed through unchanged, so the add-in can parent its window
			// to the schedule's window.
			var retArg = getManagedICustomFieldEditPropertiesServer().EditProperties(marg1, marg2, arg3ToSend);
			ret = null;
			// The result is converted back into a proxy for the native caller. A null result from
			// the add-in leaves ret as whatever the conversion yields for null.
			global::Module1.ConvertCustomFieldPropertiesToProxy(retArg, ref ret);
			// Keeps this wrapper alive across the add-in call and the conversions.
			global::System.GC.KeepAlive(this);
			return ret;
		}

		internal global::Autodesk.Revit.UI.ICustomFieldEditPropertiesServer getManagedICustomFieldEditPropertiesServer()
		{
			// Returns null if the stored instance does not implement the interface.
			return m_managedInstance as Autodesk.Revit.UI.ICustomFieldEditPropertiesServer;
		}
	} // end of class ICustomFieldEditPropertiesServerManagedWrapper

	/// <summary>
	/// Builds managed wrappers for add-ins that implement the custom-field edit server.
	/// </summary>
	internal class ICustomFieldEditPropertiesServerInterfaceWrapperCreator : InterfaceManagedWrapperCreator
	{
		private static ICustomFieldEditPropertiesServerInterfaceWrapperCreator s_managedWrapperCreator;

		/// <summary>
		/// Must run once before the host needs wrappers. The constructor registers the creator in
		/// MapOfManagedWrapperCreators.
		/// </summary>
		public static void create()
		{
			s_managedWrapperCreator = new ICustomFieldEditPropertiesServerInterfaceWrapperCreator();
		}

		/// <summary>
		/// Returns null when the object does not implement the server interface, so the caller can
		/// fall back to other creators.
		/// </summary>
		public virtual ProxyInterfaceBase createManagedWrapper(object interfaceObject)
		{
			var manageableObject = interfaceObject as global::Autodesk.Revit.UI.ICustomFieldEditPropertiesServer;
			if (manageableObject != null) {
				return new ICustomFieldEditPropertiesServerManagedWrapper(manageableObject);
			}
			return null;
		}

		/// <summary>
		/// Private so that instances come only from create(). Each new instance registers itself
		/// under the interface type.
		/// </summary>
		private ICustomFieldEditPropertiesServerInterfaceWrapperCreator() : base()
		{
			MapOfManagedWrapperCreators.add(typeof(Autodesk.Revit.UI.ICustomFieldEditPropertiesServer), this);
		}
	} // end of class ICustomFieldEditPropertiesServerInterfaceWrapperCreator
} // end of namespace Autodesk.Revit.UI

namespace Autodesk.Revit.UI.Mechanical
{
	internal partial class IDuctFittingAndAccessoryPressureDropUIServerProxy : Autodesk.Revit.DB.ExternalService.IExternalServerProxy, global::Autodesk.Revit.UI.Mechanical.IDuctFittingAndAccessoryPressureDropUIServer
	{
		/// <summary>
		/// The `as` cast passes null to the base class for a wrapper of another type.
		/// </summary>
		internal IDuctFittingAndAccessoryPressureDropUIServerProxy(object pNativeWrapper) : base(pNativeWrapper as Autodesk.Revit.Proxy.UI.Mechanical.IDuctFittingAndAccessoryPressureDropUIServerNativeWrapper)
		{
		}

		internal Autodesk.Revit.Proxy.UI.Mechanical.IDuctFittingAndAccessoryPressureDropUIServerNativeWrapper getProxyAsIDuctFittingAndAccessoryPressureDropUIServerBase()
		{
			return getProxy() as Autodesk.Revit.Proxy.UI.Mechanical.IDuctFittingAndAccessoryPressureDropUIServerNativeWrapper;
		}
	} // end of class IDuctFittingAndAccessoryPressureDropUIServerProxy

	/// <summary>
	/// Forwards the host's pressure-drop settings calls to the managed add-in server.
	/// </summary>
	internal class IDuctFittingAndAccessoryPressureDropUIServerManagedWrapper : Autodesk.Revit.DB.ExternalService.IExternalServerManagedWrapper, Autodesk.Revit.Proxy.UI.Mechanical.IDuctFittingAndAccessoryPressureDropUIServerBase
	{
		internal IDuctFittingAndAccessoryPressureDropUIServerManagedWrapper(global::Autodesk.Revit.UI.Mechanical.IDuctFittingAndAccessoryPressureDropUIServer managedInstance) : base(managedInstance)
		{
		}

		/// <summary>
		/// This method should return the DB Server GUID which corresponds to the add-in
		/// which should be triggered to show DuctFitting and Accessories pressure drop settings dialog.
		/// </summary>
		/// <returns>The DB Server GUID</returns>
		/// <seealso cref="Autodesk.Revit.DB.ExternalService.IExternalServer"/>
		public virtual System.Guid GetDBServerId()
		{
			// The Guid is copied by value from the add-in.
			var ret = getManagedIDuctFittingAndAccessoryPressureDropUIServer().GetDBServerId();
			System.Guid retToSend = default(System.Guid);
			retToSend = ret;
			global::System.GC.KeepAlive(this);
			return retToSend;
		}

		/// <summary>
		/// This method will be called to allow the add-in to show the dialog of DuctFitting and Accessories pressure drop settings
		/// provided when the client was launched.
		/// </summary>
		/// <param name="data">Provides the input/output data for DuctFitting and Accessories pressure drop settings</param>
		/// <returns>If the add-in runs successfully, true is returned and the add-in should use the given data object as the return data.</returns>
		[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
		public virtual bool ShowSettings(Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy data)
		{
			// The native data proxy is converted to the public data object first. The add-in then
			// edits that object in place, and the returned bool signals success.
			var arg1 = data;
			bool ret = false;
			global::Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIData marg1 = null;
			global::Module1.ConvertProxyToDuctPressureDropUIData(arg1, ref marg1);
			ret = getManagedIDuctFittingAndAccessoryPressureDropUIServer().ShowSettings(marg1);
			// Keeps this wrapper alive until the add-in returns.
			global::System.GC.KeepAlive(this);
			return ret;
		}

		internal global::Autodesk.Revit.UI.Mechanical.IDuctFittingAndAccessoryPressureDropUIServer getManagedIDuctFittingAndAccessoryPressureDropUIServer()
		{
			return m_managedInstance as Autodesk.Revit.UI.Mechanical.IDuctFittingAndAccessoryPressureDropUIServer;
		}
	} // end of class IDuctFittingAndAccessoryPressureDropUIServerManagedWrapper

	internal class IDuctFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreator : InterfaceManagedWrapperCreator
	{
		private static IDuctFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreator s_managedWrapperCreator;

		/// <summary>
		/// Call once at startup so the host can find this creator by interface type.
		/// </summary>
		public static void create()
		{
			s_managedWrapperCreator = new IDuctFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreator();
		}

		/// <summary>
		/// Returns null for objects that do not implement the interface.
		/// </summary>
		public virtual ProxyInterfaceBase createManagedWrapper(object interfaceObject)
		{
			var manageableObject = interfaceObject as global::Autodesk.Revit.UI.Mechanical.IDuctFittingAndAccessoryPressureDropUIServer;
			if (manageableObject != null) {
				return new IDuctFittingAndAccessoryPressureDropUIServerManagedWrapper(manageableObject);
			}
			return null;
		}

		/// <summary>
		/// Registration happens as a side effect of construction.
		/// </summary>
		private IDuctFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreator() : base()
		{
			MapOfManagedWrapperCreators.add(typeof(Autodesk.Revit.UI.Mechanical.IDuctFittingAndAccessoryPressureDropUIServer), this);
		}
	} // end of class IDuctFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreator
} // end of namespace Autodesk.Revit.UI.Mechanical

namespace Autodesk.Revit.UI.Electrical
{
	internal partial class IElectricalAnalyticalLoadCombinationUIServerProxy : Autodesk.Revit.DB.ExternalService.IExternalServerProxy, global::Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadCombinationUIServer
	{
		/// <summary>
		/// The `as` cast gives null for a native wrapper of another type.
		/// </summary>
		internal IElectricalAnalyticalLoadCombinationUIServerProxy(object pNativeWrapper) : base(pNativeWrapper as Autodesk.Revit.Proxy.UI.Electrical.IElectricalAnalyticalLoadCombinationUIServerNativeWrapper)
		{
		}

		internal Autodesk.Revit.Proxy.UI.Electrical.IElectricalAnalyticalLoadCombinationUIServerNativeWrapper getProxyAsIElectricalAnalyticalLoadCombinationUIServerBase()
		{
			return getProxy() as Autodesk.Revit.Proxy.UI.Electrical.IElectricalAnalyticalLoadCombinationUIServerNativeWrapper;
		}
	} // end of class IElectricalAnalyticalLoadCombinationUIServerProxy

	/// <summary>
	/// Forwards load combination dialog calls to the add-in.
	/// </summary>
	internal class IElectricalAnalyticalLoadCombinationUIServerManagedWrapper : Autodesk.Revit.DB.ExternalService.IExternalServerManagedWrapper, Autodesk.Revit.Proxy.UI.Electrical.IElectricalAnalyticalLoadCombinationUIServerBase
	{
		internal IElectricalAnalyticalLoadCombinationUIServerManagedWrapper(global::Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadCombinationUIServer managedInstance) : base(managedInstance)
		{
		}

		/// <summary>
		/// This method will be called to allow the add-in to show the Electrical Analytical Load Combination Type dialog
		/// provided when the client was launched.
		/// </summary>
		/// <param name="document">Input document</param>
		/// <param name="data">Provides the input/output data for Electrical Analytical Load Combination Type</param>
		/// <returns>If the add-in runs successfully, true is returned and the add-in should use the given data object as the return data.</returns>
		[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
		public virtual bool ShowDialog(Autodesk.Revit.Proxy.DB.DocumentProxy document, Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadCombinationUIDataProxy data)
		{
			// Both the document and the data are converted before the add-in runs, so the add-in
			// sees only public types.
			var arg2 = data;
			Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadCombinationUIData marg2 = null;
			bool ret = false;
			Autodesk.Revit.DB.Document marg1 = null;
			global::Module1.ConvertDocumentToPublicCore(document, ref marg1);
			marg2 = null;
			global::Module1.ConvertProxyToLoadCombinationUIData(arg2, ref marg2);
			// The add-in's bool is returned unchanged. True means the data object holds the
			// result.
			ret = getManagedIElectricalAnalyticalLoadCombinationUIServer().ShowDialog(marg1, marg2);
			global::System.GC.KeepAlive(this);
			return ret;
		}

		internal global::Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadCombinationUIServer getManagedIElectricalAnalyticalLoadCombinationUIServer()
		{
			return m_managedInstance as Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadCombinationUIServer;
		}
	} // end of class IElectricalAnalyticalLoadCombinationUIServerManagedWrapper

	internal class IElectricalAnalyticalLoadCombinationUIServerInterfaceWrapperCreator : InterfaceManagedWrapperCreator
	{
		private static IElectricalAnalyticalLoadCombinationUIServerInterfaceWrapperCreator s_managedWrapperCreator;

		/// <summary>
		/// Registers this creator for the load combination server interface.
		/// </summary>
		public static void create()
		{
			s_managedWrapperCreator = new IElectricalAnalyticalLoadCombinationUIServerInterfaceWrapperCreator();
		}

		/// <summary>
		/// Returns null when the interface is not implemented.
		/// </summary>
		public virtual ProxyInterfaceBase createManagedWrapper(object interfaceObject)
		{
			var manageableObject = interfaceObject as global::Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadCombinationUIServer;
			if (manageableObject != null) {
				return new IElectricalAnalyticalLoadCombinationUIServerManagedWrapper(manageableObject);
			}
			return null;
		}

		private IElectricalAnalyticalLoadCombinationUIServerInterfaceWrapperCreator() : base()
		{
			MapOfManagedWrapperCreators.add(typeof(Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadCombinationUIServer), this);
		}
	} // end of class IElectricalAnalyticalLoadCombinationUIServerInterfaceWrapperCreator
} // end of namespace Autodesk.Revit.UI.Electrical

namespace Autodesk.Revit.UI.Electrical
{
	internal partial class IElectricalAnalyticalLoadSetUIServerProxy : Autodesk.Revit.DB.ExternalService.IExternalServerProxy, global::Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadSetUIServer
	{
		internal IElectricalAnalyticalLoadSetUIServerProxy(object pNativeWrapper) : base(pNativeWrapper as Autodesk.Revit.Proxy.UI.Electrical.IElectricalAnalyticalLoadSetUIServerNativeWrapper)
		{
		}

		internal Autodesk.Revit.Proxy.UI.Electrical.IElectricalAnalyticalLoadSetUIServerNativeWrapper getProxyAsIElectricalAnalyticalLoadSetUIServerBase()
		{
			return getProxy() as Autodesk.Revit.Proxy.UI.Electrical.IElectricalAnalyticalLoadSetUIServerNativeWrapper;
		}
	} // end of class IElectricalAnalyticalLoadSetUIServerProxy

	/// <summary>
	/// Forwards load set dialog calls to the add-in.
	/// </summary>
	internal class IElectricalAnalyticalLoadSetUIServerManagedWrapper : Autodesk.Revit.DB.ExternalService.IExternalServerManagedWrapper, Autodesk.Revit.Proxy.UI.Electrical.IElectricalAnalyticalLoadSetUIServerBase
	{
		internal IElectricalAnalyticalLoadSetUIServerManagedWrapper(global::Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadSetUIServer managedInstance) : base(managedInstance)
		{
		}

		/// <summary>
		/// This method will be called to allow the add-in to show the Electrical Analytical Load Set Type dialog
		/// provided when the client was launched.
		/// </summary>
		/// <param name="document">Input document</param>
		/// <param name="data">Provides the input/output data for Electrical Analytical Load Set Type</param>
		/// <returns>If the add-in runs successfully, true is returned and the add-in should use the given data object as the return data.</returns>
		[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
		public virtual bool ShowDialog(Autodesk.Revit.Proxy.DB.DocumentProxy document, Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadSetUIDataProxy data)
		{
			// The document and data proxies are converted to public types before the call.
			var arg2 = data;
			Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadSetUIData marg2 = null;
			bool ret = false;
			Autodesk.Revit.DB.Document marg1 = null;
			global::Module1.ConvertDocumentToPublicCore(document, ref marg1);
			marg2 = null;
			global::Module1.ConvertProxyToLoadSetUIData(arg2, ref marg2);
			// A true return means the add-in's changes to marg2 should be used.
			ret = getManagedIElectricalAnalyticalLoadSetUIServer().ShowDialog(marg1, marg2);
			global::System.GC.KeepAlive(this);
			return ret;
		}

		internal global::Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadSetUIServer getManagedIElectricalAnalyticalLoadSetUIServer()
		{
			return m_managedInstance as Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadSetUIServer;
		}
	} // end of class IElectricalAnalyticalLoadSetUIServerManagedWrapper

	internal class IElectricalAnalyticalLoadSetUIServerInterfaceWrapperCreator : InterfaceManagedWrapperCreator
	{
		private static IElectricalAnalyticalLoadSetUIServerInterfaceWrapperCreator s_managedWrapperCreator;

		/// <summary>
		/// Registers this creator for the load set server interface.
		/// </summary>
		public static void create()
		{
			s_managedWrapperCreator = new IElectricalAnalyticalLoadSetUIServerInterfaceWrapperCreator();
		}

		/// <summary>
		/// Returns null when the interface is not implemented.
		/// </summary>
		public virtual ProxyInterfaceBase createManagedWrapper(object interfaceObject)
		{
			var manageableObject = interfaceObject as global::Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadSetUIServer;
			if (manageableObject != null) {
				return new IElectricalAnalyticalLoadSetUIServerManagedWrapper(manageableObject);
			}
			return null;
		}

		private IElectricalAnalyticalLoadSetUIServerInterfaceWrapperCreator() : base()
		{
			MapOfManagedWrapperCreators.add(typeof(Autodesk.Revit.UI.Electrical.IElectricalAnalyticalLoadSetUIServer), this);
		}
	} // end of class IElectricalAnalyticalLoadSetUIServerInterfaceWrapperCreator
} // end of namespace Autodesk.Revit.UI.Electrical

namespace Autodesk.Revit.UI
{
	internal partial class IExternalResourceUIServerProxy : Autodesk.Revit.DB.ExternalService.IExternalServerProxy, global::Autodesk.Revit.UI.IExternalResourceUIServer
	{
		/// <summary>
		/// The `as` cast passes null to the base class for a wrapper of another type.
		/// </summary>
		internal IExternalResourceUIServerProxy(object pNativeWrapper) : base(pNativeWrapper as Autodesk.Revit.Proxy.UI.IExternalResourceUIServerNativeWrapper)
		{
		}

		/// <summary>
		/// Returns null if the stored proxy is not this wrapper type.
		/// </summary>
		internal Autodesk.Revit.Proxy.UI.IExternalResourceUIServerNativeWrapper getProxyAsIExternalResourceUIServerBase()
		{
			return getProxy() as Autodesk.Revit.Proxy.UI.IExternalResourceUIServerNativeWrapper;
		}
	} // end of class IExternalResourceUIServerProxy
} // end of namespace Autodesk.Revit.UI
