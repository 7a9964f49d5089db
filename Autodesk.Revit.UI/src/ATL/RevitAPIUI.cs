/*
 * Converts between Revit proxy objects and the public UI API types, and keeps the module's load,
 * unload and exit bookkeeping. The ToPublic helpers look up a creator for a proxy through
 * PublicAPIRuntimeMap and cast what it builds. The ToProxy helpers ask the public object for its
 * proxy, and both directions map null to null. Loading goes through LoadNativeModule, which counts
 * the module in jhv, keeps an error message in a GCHandle slot and turns any failure into a load
 * exception carrying that message. OnModuleUnload, registered by RegisterUnloadEvents, decrements
 * the same count and calls nks for the last reference, while BeginInit and EndInit keep a separate
 * reference count tied to an exit-handle object.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System.Security;
using System.Security.Permissions;
using System.Security.Principal;
using System.Threading;
using Microsoft.Win32;
using bk;
using c;
using Autodesk.Revit.UI;
using Autodesk.Revit;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Fabrication;
using Autodesk.Revit.UI.Mechanical;
using Autodesk.Revit.UI.Plumbing;
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.DB.Fabrication;
using Autodesk.Revit.Proxy.UI;
using Autodesk.Revit.Proxy.UI.Mechanical;

internal partial class Module1
{
	/// <summary>
	/// Every field below carries FixedAddressValueType, so the runtime keeps its storage at one
	/// fixed address, which lets pointers to it stay valid.
	/// </summary>
	[FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitend_app_domain = null;

	/// <summary>
	/// Holds a GCHandle in raw form; GetExitHandle rebuilds the handle from it, and SetExitHandle
	/// clears it to null.
	/// </summary>
	[FixedAddressValueType]
	internal static unsafe void* ExitHandlePointer = null;

	/// <summary>
	/// Counts IncrementInitCount calls not yet matched by DecrementInitCount; it restarts at 0
	/// whenever a new exit handle is created, and njf runs when it falls back to 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int InitRefCount = 0;

	/// <summary>
	/// Size recorded by _initatexit_app_domain for the list that starts at
	/// __onexitbegin_app_domain; it is set to 32.
	/// </summary>
	[FixedAddressValueType]
	internal static ulong __exit_list_size_app_domain = 0uL;

	/// <summary>
	/// Start of the app-domain exit list, stored as an EncodePointer result rather than a raw
	/// address.
	/// </summary>
	[FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitbegin_app_domain = null;

	/// <summary>
	/// Set to 1 by the first OnModuleUnload call that passes the ExitRequested check, so the unload
	/// work runs once until ResetUnloadEntered clears it.
	/// </summary>
	[FixedAddressValueType]
	internal static int UnloadEntered = 0;

	/// <summary>
	/// Each of the four Progress fields starts at NotStarted and has a Reset method below that puts
	/// it back there.
	/// </summary>
	[FixedAddressValueType]
	internal static c.Progress AppDomainProgress = c.Progress.NotStarted;

	[FixedAddressValueType]
	internal static c.Progress ExitProgress = c.Progress.NotStarted;

	/// <summary>
	/// OnModuleUnload does nothing while this is 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int ExitRequested = 0;

	[FixedAddressValueType]
	internal static bool IsRegistered = false;

	[FixedAddressValueType]
	internal static c.Progress ModuleLoadProgress = c.Progress.NotStarted;

	[FixedAddressValueType]
	internal static c.Progress UnloadProgress = c.Progress.NotStarted;

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void delete(void* pointer, ulong size);

	/// <summary>
	/// Windows EncodePointer; a value stored through it must go through DecodePointer before it can
	/// be followed as an address.
	/// </summary>
	[DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Unicode, EntryPoint = "EncodePointer", ExactSpelling = true, PreserveSig = true, SetLastError = false)]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[SuppressUnmanagedCodeSecurity]
	[SecurityCritical]
	public static extern unsafe void* EncodePointer(void* _Ptr);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern unsafe void delete(void* pointer);

	/// <summary>
	/// CRT _cexit runs the C runtime's exit-time cleanup without ending the process;
	/// CleanupNativeStartup calls it.
	/// </summary>
	[DllImport("API-MS-WIN-CRT-RUNTIME-L1-1-0.DLL", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, EntryPoint = "_cexit", ExactSpelling = false, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _cexit();

	/// <summary>
	/// A null proxy gives null. Otherwise the creator registered for the proxy builds the public
	/// object. If no creator is found, the ref argument keeps whatever the caller passed in, and a
	/// result of another type becomes null through the as cast.
	/// </summary>
	internal static void ToPublicDuctFittingDataItem(DuctFittingAndAccessoryPressureDropUIDataItemProxy pProxyObj, ref DuctFittingAndAccessoryPressureDropUIDataItem pPublicObj)
	{
		object obj;
		if (pProxyObj == null)
		{
			pPublicObj = null;
		}
		else
		{
			PublicAPICreator pac = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
			if (!(pac == null))
			{
				obj = pac(pProxyObj);
				pPublicObj = obj as DuctFittingAndAccessoryPressureDropUIDataItem;
			}
		}
	}

	/// <summary>
	/// Same lookup-and-cast pattern as ToPublicDuctFittingDataItem, producing a
	/// FabricationPartSizeMap.
	/// </summary>
	internal static void ToPublicPartSizeMap(FabricationPartSizeMapProxy pProxyObj, ref FabricationPartSizeMap pPublicObj)
	{
		object obj;
		if (pProxyObj == null)
		{
			pPublicObj = null;
		}
		else
		{
			PublicAPICreator pac = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
			if (!(pac == null))
			{
				obj = pac(pProxyObj);
				pPublicObj = obj as FabricationPartSizeMap;
			}
		}
	}

	/// <summary>
	/// A null public object maps to a null proxy; otherwise the object supplies its own proxy.
	/// </summary>
	internal static void ToProxyLoadData(ExternalResourceLoadData pPublicObj, ref ExternalResourceLoadDataProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	internal static void ToPublicLoadData(ExternalResourceLoadDataProxy pProxyObj, ref ExternalResourceLoadData pPublicObj)
	{
		object obj;
		if (pProxyObj == null)
		{
			pPublicObj = null;
		}
		else
		{
			PublicAPICreator pac = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
			if (!(pac == null))
			{
				obj = pac(pProxyObj);
				pPublicObj = obj as ExternalResourceLoadData;
			}
		}
	}

	internal static void ToPublicReference(ReferenceProxy pProxyObj, ref Reference pPublicObj)
	{
		object obj;
		if (pProxyObj == null)
		{
			pPublicObj = null;
		}
		else
		{
			PublicAPICreator pac = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
			if (!(pac == null))
			{
				obj = pac(pProxyObj);
				pPublicObj = obj as Reference;
			}
		}
	}

	/// <summary>
	/// Reads the proxy through the APIObject base, so a proxy that is not a ReferenceProxy yields
	/// null rather than an exception.
	/// </summary>
	internal static void ToProxyReference(Reference pPublicObj, ref ReferenceProxy pProxyObj)
	{
		object proxy;
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			proxy = ((APIObject)pPublicObj).getProxy();
			pProxyObj = proxy as ReferenceProxy;
		}
	}

	internal static void ToPublicPipeFittingDataItem(Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItemProxy pProxyObj, ref PipeFittingAndAccessoryPressureDropUIDataItem pPublicObj)
	{
		object obj;
		if (pProxyObj == null)
		{
			pPublicObj = null;
		}
		else
		{
			PublicAPICreator pac = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
			if (!(pac == null))
			{
				obj = pac(pProxyObj);
				pPublicObj = obj as PipeFittingAndAccessoryPressureDropUIDataItem;
			}
		}
	}

	internal static void ToPublicProjectBrowserItemInfo(ProjectBrowserItemInfoProxy pProxyObj, ref ProjectBrowserItemInfo pPublicObj)
	{
		object obj;
		if (pProxyObj == null)
		{
			pPublicObj = null;
		}
		else
		{
			PublicAPICreator pac = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
			if (!(pac == null))
			{
				obj = pac(pProxyObj);
				pPublicObj = obj as ProjectBrowserItemInfo;
			}
		}
	}

	internal static void ToPublicRevitFileInfo(RevitFileInfoProxy pProxyObj, ref RevitFileInfo pPublicObj)
	{
		object obj;
		if (pProxyObj == null)
		{
			pPublicObj = null;
		}
		else
		{
			PublicAPICreator pac = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
			if (!(pac == null))
			{
				obj = pac(pProxyObj);
				pPublicObj = obj as RevitFileInfo;
			}
		}
	}

	internal static void ToProxyLinkLoadResult(LinkLoadResult pPublicObj, ref LinkLoadResultProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	internal static void ToProxyPartSizeMap(FabricationPartSizeMap pPublicObj, ref FabricationPartSizeMapProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Does nothing; it pairs with AllocatePlacement, which hands back storage the caller already
	/// owns.
	/// </summary>
	internal static unsafe void delete(void* pointer, void* place, bk.__clr_placement_new_t tag)
	{
	}

	/// <summary>
	/// Ignores size and returns _Where unchanged, so the object is built in place in the caller's
	/// memory.
	/// </summary>
	internal static unsafe void* AllocatePlacement(ulong size, void* _Where, bk.__clr_placement_new_t tag)
	{
		return _Where;
	}

	/// <summary>
	/// Returns the handle rebuilt from ExitHandlePointer as a boxed GCHandle, or null when that
	/// pointer is null.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe ValueType GetExitHandle()
	{
		if (ExitHandlePointer != null)
		{
			IntPtr handlePtr = new IntPtr(ExitHandlePointer);
			return GCHandle.FromIntPtr(handlePtr);
		}
		return null;
	}

	/// <summary>
	/// Clears ExitHandlePointer before passing value on to njd.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe void SetExitHandle(object value)
	{
		ExitHandlePointer = null;
		njd(value);
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool HasExitHandle()
	{
		return nje() != null;
	}

	/// <summary>
	/// When no exit handle exists, a fresh handle object is created and the count restarts at 0, so
	/// that call leaves it at 1; with a handle already present, a call only adds one.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void IncrementInitCount()
	{
		if (!HasExitHandle())
		{
			SetExitHandle(new object());
			InitRefCount = 0;
		}
		InitRefCount = InitRefCount + 1;
	}

	/// <summary>
	/// When the count reaches 0, njf runs. For example, two BeginInit calls raise the count to 2,
	/// and njf runs on the second EndInit.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void DecrementInitCount()
	{
		InitRefCount = InitRefCount - 1;
		if (InitRefCount == 0)
		{
			njf();
		}
	}

	/// <summary>
	/// Locks on the object nje returns, so the matching ExitLock must run on the same thread, as
	/// Monitor requires.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void EnterLock()
	{
		Monitor.Enter(nje());
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static void ExitLock()
	{
		Monitor.Exit(nje());
	}

	/// <summary>
	/// Takes the lock only when an exit handle exists and reports whether it did, which avoids
	/// handing a null object to Monitor.Enter.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool TryEnterLock()
	{
		bool entered = false;
		if (HasExitHandle())
		{
			EnterLock();
			entered = true;
		}
		return entered;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool TryExitLock()
	{
		bool exited = false;
		if (HasExitHandle())
		{
			ExitLock();
			exited = true;
		}
		return exited;
	}

	/// <summary>
	/// Adds this caller to the count, then reports whether an exit handle exists.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool BeginInit()
	{
		IncrementInitCount();
		return HasExitHandle();
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void EndInit()
	{
		DecrementInitCount();
	}

	/// <summary>
	/// Only when BeginInit returns true does this allocate a 256-byte block, make its encoded
	/// address both start and end of the list, record the size and return 1; otherwise it returns 0
	/// and leaves the fields unchanged.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe int _initatexit_m()
	{
		int result = 0;
		if (BeginInit())
		{
			IntPtr block = Marshal.AllocHGlobal(256);
			jgh = (delegate*<void>*)EncodePointer(block.ToPointer());
			jgl = jgh;
			// 32 is the number of 8-byte function pointers that a 256-byte block holds.
			jgi = 32ul;
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// Performs the same setup as _initatexit_m for the app-domain list, but returns 1 even when
	/// BeginInit returns false.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe int _initatexit_app_domain()
	{
		if (BeginInit())
		{
			IntPtr block = Marshal.AllocHGlobal(256);
			__onexitbegin_app_domain = (delegate*<void>*)EncodePointer(block.ToPointer());
			// With start equal to end, the list begins empty.
			__onexitend_app_domain = __onexitbegin_app_domain;
			__exit_list_size_app_domain = 32ul;
		}
		return 1;
	}

	/// <summary>
	/// Widens count to ulong and forwards the call to the overload that takes a ulong count.
	/// </summary>
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static unsafe void __ehvec_dtor(void* ptr, ulong size, int count, delegate*<void*, void> destructor)
	{
		__ehvec_dtor(ptr, size, (ulong)count, destructor);
	}

	/// <summary>
	/// Carries both the failure that stopped the load and the one raised while cleaning up after
	/// it.
	/// </summary>
	internal static void ThrowNestedException(Exception innerException, Exception nestedException)
	{
		throw new c.ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
	}

	internal static void ThrowLoadException(string errorMessage)
	{
		throw new c.ModuleLoadException(errorMessage);
	}

	internal static void ThrowLoadException(string errorMessage, Exception innerException)
	{
		throw new c.ModuleLoadException(errorMessage, innerException);
	}

	/// <summary>
	/// OnModuleUnload is added through this, by RegisterUnloadEvents.
	/// </summary>
	internal static void RegisterUninitializer(EventHandler handler)
	{
		c.ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
	}

	/// <summary>
	/// Returns false when the reason is 0 or 1, and true for any other value.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool __scrt_is_safe_for_managed_code()
	{
		switch (__scrt_native_dllmain_reason)
		{
		case 0:
		case 1:
			return false;
		}
		return true;
	}

	/// <summary>
	/// Always returns 0 and never reads cookie.
	/// </summary>
	[SecuritySafeCritical]
	internal static unsafe int NoOpCallback(void* cookie)
	{
		GC.KeepAlive(int.MaxValue);
		return 0;
	}

	/// <summary>
	/// True when njx() holds and jhu is false, or when njy() holds, jia is false and the native
	/// startup state is Uninitialized.
	/// </summary>
	[SecuritySafeCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool NeedsNativeShutdown()
	{
		return (njx() && !jhu) || (njy() && !jia && __scrt_current_native_startup_state == __scrt_native_startup_state.Uninitialized);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsNativeReady()
	{
		return jhs;
	}

	internal static void ResetExitRequested()
	{
		ExitRequested = 0;
	}

	internal static void ResetUnloadEntered()
	{
		UnloadEntered = 0;
	}

	internal static void ResetIsRegistered()
	{
		IsRegistered = false;
	}

	internal static void ResetModuleLoadProgress()
	{
		ModuleLoadProgress = c.Progress.NotStarted;
	}

	internal static void ResetAppDomainProgress()
	{
		AppDomainProgress = c.Progress.NotStarted;
	}

	internal static void ResetUnloadProgress()
	{
		UnloadProgress = c.Progress.NotStarted;
	}

	internal static void ResetExitProgress()
	{
		ExitProgress = c.Progress.NotStarted;
	}

	[SecuritySafeCritical]
	internal static unsafe void OnAppDomainInitFailed(c.LanguageSupport* languageSupport)
	{
		// The message goes into the handle slot before nkb runs, so a later GetNativeErrorMessage
		// names appdomain initialization as the failing step.
		SetNativeErrorMessage((NativeHandleRef*)languageSupport, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
		nkb();
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe void RegisterUnloadEvents(c.LanguageSupport* languageSupport)
	{
		// The message is set before registering, so a failure during registration is reported with
		// this step's text.
		SetNativeErrorMessage((NativeHandleRef*)languageSupport, "The C++ module failed to load during registration for the unload events.\n");
		RegisterUninitializer(new EventHandler(OnModuleUnload));
	}

	[SecurityCritical]
	internal static void RunAppExitCallback()
	{
		_app_exit_callback();
	}

	/// <summary>
	/// Runs _exit_callback and then clears the startup flags. _cexit runs only when jhx is set, and
	/// that same branch resets the startup state to Uninitialized. The method returns 0 and never
	/// reads cookie.
	/// </summary>
	[SecurityCritical]
	internal static unsafe int CleanupNativeStartup(void* cookie)
	{
		_exit_callback();
		jhu = false;
		if (jhx)
		{
			_cexit();
			__scrt_current_native_startup_state = __scrt_native_startup_state.Uninitialized;
			jhx = false;
		}
		jia = false;
		return 0;
	}

	[SecurityCritical]
	[PrePrepareMethod]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static void OnModuleUnload(object sender, EventArgs e)
	{
		// Nothing happens unless an exit was requested, and the exchange lets only the first
		// caller through, so jhv drops once per unload. The decrement result is captured before
		// the callback runs, and nks is called only when that result reached 0.
		if (ExitRequested != 0 && Interlocked.Exchange(ref UnloadEntered, 1) == 0)
		{
			bool lastReference = Interlocked.Decrement(ref jhv) == 0;
			RunAppExitCallback();
			if (lastReference)
			{
				nks();
			}
		}
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static unsafe void HandleUnloadException(c.LanguageSupport* languageSupport, Exception innerException)
	{
		// Undoes the jhv count that LoadNativeModule took before the failure.
		try
		{
			bool lastReference = Interlocked.Decrement(ref jhv) == 0;
			RunAppExitCallback();
			if (lastReference)
			{
				nks();
			}
		}
		catch (Exception nestedException)
		{
			// Any exception from the cleanup is rethrown as a nested exception that also holds
			// innerException, so neither failure is lost; the bare catch below handles thrown
			// objects that are not Exception.
			ThrowNestedException(innerException, nestedException);
		}
		catch
		{
			ThrowNestedException(innerException, null);
		}
	}

	[SecurityCritical]
	internal static unsafe c.LanguageSupport* AllocateNativeHandle(c.LanguageSupport* languageSupport)
	{
		AllocNativeErrorHandle((NativeHandleRef*)languageSupport);
		return languageSupport;
	}

	[SecurityCritical]
	internal static unsafe void FreeNativeHandle(c.LanguageSupport* languageSupport)
	{
		FreeNativeErrorHandle((NativeHandleRef*)languageSupport);
	}

	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe void LoadNativeModule(c.LanguageSupport* languageSupport)
	{
		// Records whether jhv was incremented, so the failure path undoes the count only when it
		// was actually taken.
		bool counted = false;
		RuntimeHelpers.PrepareConstrainedRegions();
		try
		{
			// Default message, read back on failure unless a later step has replaced it.
			SetNativeErrorMessage((NativeHandleRef*)languageSupport, "The C++ module failed to load.\n");
			RuntimeHelpers.PrepareConstrainedRegions();
			// The increment sits in the finally of an empty try inside a constrained region, so
			// the increment and the counted flag cannot be separated by a thread abort.
			try
			{
			}
			finally
			{
				Interlocked.Increment(ref jhv);
				counted = true;
			}
			nkp(languageSupport);
		}
		catch (Exception ex)
		{
			if (counted)
			{
				HandleUnloadException(languageSupport, ex);
			}
			// Every failure leaves as a load exception carrying the stored message, unless
			// HandleUnloadException throws its nested exception first.
			ThrowLoadException(GetNativeErrorMessage((NativeHandleRef*)languageSupport), ex);
		}
		catch
		{
			if (counted)
			{
				HandleUnloadException(languageSupport, null);
			}
			ThrowLoadException(GetNativeErrorMessage((NativeHandleRef*)languageSupport), null);
		}
	}

	/// <summary>
	/// The slot holds a GCHandle value as a 64-bit integer. The handle's target is read back as a
	/// string, and it is null if no message has been set since AllocNativeErrorHandle.
	/// </summary>
	[SecuritySafeCritical]
	internal static unsafe string GetNativeErrorMessage(NativeHandleRef* handleRef)
	{
		IntPtr handlePtr = new IntPtr(*(long*)handleRef);
		GCHandle handle = (GCHandle)handlePtr;
		return (string)handle.Target;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe NativeHandleRef* SetNativeErrorMessage(NativeHandleRef* handleRef, string message)
	{
		IntPtr handlePtr = new IntPtr(*(long*)handleRef);
		GCHandle handle = (GCHandle)handlePtr;
		// Only the target changes; the handle, and therefore the slot, stays the same.
		handle.Target = message;
		return handleRef;
	}

	/// <summary>
	/// Frees the handle and writes 0 into the slot, so the slot must be allocated again before Get
	/// or Set can use it.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe void FreeNativeErrorHandle(NativeHandleRef* handleRef)
	{
		IntPtr handlePtr = new IntPtr(*(long*)handleRef);
		GCHandle handle = (GCHandle)handlePtr;
		handle.Free();
		*(long*)handleRef = 0L;
	}

	[DebuggerStepThrough]
	[SecuritySafeCritical]
	internal static unsafe NativeHandleRef* AllocNativeErrorHandle(NativeHandleRef* handleRef)
	{
		// Allocates a handle with no target, so the message stays null until SetNativeErrorMessage
		// runs.
		IntPtr handlePtr = (IntPtr)GCHandle.Alloc(null);
		*(long*)handleRef = handlePtr.ToInt64();
		return handleRef;
	}

	[DebuggerStepThrough]
	internal static ModuleHandle GetThisModuleHandle()
	{
		return typeof(c.ThisModule).Module.ModuleHandle;
	}

	/// <summary>
	/// Treats the pointer's value as a metadata method token in this module. The value is narrowed
	/// to int and resolved through the module handle, and the method's entry point is returned as a
	/// function pointer.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe delegate*<void*> ResolveMethodPointer(delegate*<void*> methodToken)
	{
		ModuleHandle moduleHandle = GetThisModuleHandle();
		RuntimeMethodHandle methodHandle = moduleHandle.ResolveMethodHandle((int)(nint)methodToken);
		IntPtr functionPointer = methodHandle.GetFunctionPointer();
		return (delegate*<void*>)functionPointer.ToPointer();
	}
}

/// <summary>
/// Opaque 8-byte value; ReleaseString hands its address to nlz.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal struct AString
{
	private long _value;

	[SpecialName]
	public static unsafe void ReleaseString(AString* instance)
	{
		Module1.nlz(instance);
	}
}

namespace ATL
{
	[StructLayout(LayoutKind.Sequential, Size = 8)]
	[NativeCppClass]
	internal struct PointerWrapper
	{
		private long _value;

		[SpecialName]
		public static unsafe void ReleaseWrapper(PointerWrapper* instance)
		{
			Module1.nlw(instance);
		}
	}
}

[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal struct ForgeTypeId
{
	private long _value;

	[SpecialName]
	public static unsafe void ReleaseTypeId(ForgeTypeId* instance)
	{
		Module1.nmc(instance);
	}
}

/// <summary>
/// StructLayout Size makes this 16 bytes, although only one 8-byte field is declared, so the other
/// 8 bytes are unnamed storage.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 16)]
[NativeCppClass]
internal struct ResourceId
{
	private long _value;

	[SpecialName]
	public static unsafe void ReleaseResourceId(ResourceId* instance)
	{
		Module1.nlu(instance);
	}
}

namespace NativeStd
{
	/// <summary>
	/// StructLayout Size makes this 64 bytes around one named 8-byte field; ReleaseBuffer passes
	/// its address on as a gg pointer.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Size = 64)]
	[NativeCppClass]
	[UnsafeValueType]
	internal struct StreamBuffer64
	{
		private long _value;

		[SpecialName]
		public static unsafe void ReleaseBuffer(StreamBuffer64* instance)
		{
			Module1.jlw((gg*)instance);
		}
	}
}

[StructLayout(LayoutKind.Sequential, Size = 32)]
[NativeCppClass]
internal struct CMFCRestoredTabInfo
{
	private long _value;

	/// <summary>
	/// Released through nlw, the same routine PointerWrapper uses, by treating this struct's
	/// address as a PointerWrapper.
	/// </summary>
	[SpecialName]
	public static unsafe void ReleaseTabInfo(CMFCRestoredTabInfo* instance)
	{
		Module1.nlw((ATL.PointerWrapper*)instance);
	}
}

namespace NativeStd
{
	[NativeCppClass]
	internal struct ValueMover
	{
		/// <summary>
		/// The body is empty, so calling it leaves target unchanged.
		/// </summary>
		[SpecialName]
		public static unsafe void AssignValue(ValueMover* target, ValueMover* source)
		{
		}
	}
}
