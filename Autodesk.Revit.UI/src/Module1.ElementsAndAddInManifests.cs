/*
 * Gathers helpers that bridge native Revit objects and the managed UI API. Most of them treat a
 * native holder as one 8-byte pointer slot: they read, write, swap, clear or release it, allocate
 * with nre and free with nrd. A second group turns native elements, views and GUIDs into managed
 * objects in two steps: an export call fills a proxy, then an import step asks PublicAPIRuntimeMap
 * for a creator that builds the public object. A third group serves the ribbon and add-in side: it
 * maps add-in warning kinds to AddInError types, finds tabs by enum or by name, checks that a
 * panel name is unused, and lists a tab's panels, all through the shared
 * UIApplication.RibbonItemDictionary and RevitRibbonControl.RibbonControl. The release helpers
 * zero their slot after freeing, so a repeated release finds 0 and does nothing.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using UIFramework;
using WarningType = Autodesk.RevitAddIns.WarningType;

internal partial class Module1
{
	/// <summary>
	/// Writes zero into the first 8 bytes of self, which empties the holder without releasing what
	/// it pointed to, and returns self so the call can be chained.
	/// </summary>
	internal static unsafe NativeCore.jc* ClearPointer(NativeCore.jc* self)
	{
		*(long*)self = 0L;
		return self;
	}

	/// <summary>
	/// Releases the Pick held in the first 8 bytes of self. When it is not null, nps and then npj
	/// run on it, in that order. The slot is zeroed so a later release finds null and does nothing.
	/// Bit 0 of flags decides whether the 8-byte holder itself is also freed with delete: flags 1
	/// or 3 free it, while 0 or 2 leave it in place. The return value is self either way, so after
	/// a call that freed the holder it must not be dereferenced.
	/// </summary>
	internal static unsafe void* ReleaseHolder(NativeBlock107* self, uint flags)
	{
		Pick* pick = *(Pick**)self;
		if (pick != null)
		{
			nps(pick);
			npj((void*)pick);
		}
		*(long*)self = 0L;
		if ((flags & 1u) != 0u)
		{
			delete((void*)self, 8ul);
		}
		return (void*)self;
	}

	/// <summary>
	/// Moves the Pick pointer from other into self and zeroes other, so only self holds it
	/// afterwards. For example, self holding A and other holding B ends with self holding B and
	/// other holding 0. Whatever self held before is overwritten without release, so self should be
	/// empty or already released.
	/// </summary>
	internal static unsafe NativeBlock107* MovePointer(NativeBlock107* self, NativeBlock107* other)
	{
		Pick* pick = *(Pick**)other;
		*(long*)other = 0L;
		*(Pick**)self = pick;
		return self;
	}

	/// <summary>
	/// The body is empty, so self and anything it points to are left unchanged.
	/// </summary>
	internal static unsafe void NoOpRelease(NativeCore.ju* self)
	{
	}

	internal static unsafe NativeCore.ju* ZeroPointer(NativeCore.ju* self)
	{
		*(long*)self = 0L;
		return self;
	}

	/// <summary>
	/// Only reinterprets the address of self as a slot of kh pointers, with no read or copy.
	/// AsNodeSlot below returns the same address as the same type.
	/// </summary>
	internal static unsafe NativeStd.kh** AsHandleSlot(NativeCore.jc* self)
	{
		return (NativeStd.kh**)self;
	}

	internal static unsafe NativeStd.kh** AsNodeSlot(NativeCore.jc* self)
	{
		return (NativeStd.kh**)self;
	}

	/// <summary>
	/// Frees only when the stored pointer is nonzero. In that case kdk runs with the address as
	/// both arguments, then nrd gets the pointer, and only then is the slot zeroed. Because of that
	/// order, nrd still reads the old value, and a second call finds 0 and skips both calls.
	/// </summary>
	internal static unsafe void FreeIfAllocated(NativeCore.jc* self)
	{
		ulong pointer = (ulong)(*(long*)self);
		int notNull;
		if (pointer == 0uL)
		{
			notNull = 0;
		}
		else
		{
			notNull = 1;
		}
		if ((byte)notNull != 0)
		{
			long address = (long)pointer;
			kdk(address, address);
			nrd(*(long*)self);
			*(long*)self = 0L;
		}
	}

	internal static unsafe void NoOpAssign(NativeStd.mn* self, NativeStd.na* _Ptr)
	{
	}

	internal static unsafe NativeStd.mn* AsMapNode(NativeStd.mj* self)
	{
		return (NativeStd.mn*)self;
	}

	internal static unsafe mo* AsMapBase(NativeStd.mj* self)
	{
		return (mo*)self;
	}

	/// <summary>
	/// Ignores the allocator and _Count and hands only the pointer to nrd, so the count passed here
	/// has no effect on the release.
	/// </summary>
	internal static unsafe void DeallocateBlock(NativeCore.kg* _Al, NativeStd.kh* _Ptr, ulong _Count)
	{
		nrd((void*)_Ptr);
	}

	/// <summary>
	/// Returns the stored Pick pointer and zeroes the slot, which passes the duty to release it to
	/// the caller. A second call returns null.
	/// </summary>
	internal static unsafe Pick* TakeOwnership(NativeBlock107* self)
	{
		long pick = *(long*)self;
		*(long*)self = 0L;
		return (Pick*)pick;
	}

	internal static unsafe NativeCore.kg* AsAllocatorBase(NativeCore.jc* self)
	{
		return (NativeCore.kg*)self;
	}

	internal static unsafe mo* AsMapBaseFromVector(NativeStd.mv* self)
	{
		return (mo*)self;
	}

	internal static unsafe void DeallocateRaw(NativeCore.kg* self, void* p, ulong count)
	{
		nrd(p);
	}

	internal static unsafe akd* ReturnAkdArg(akd* _Arg)
	{
		return _Arg;
	}

	internal static unsafe NativeStd.ake* ReturnAkeArg(NativeStd.ake* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// The proxy starts as null, jvo fills it from nativeObj, and ImportElement builds the public
	/// Element from it. If the proxy is still null after jvo, managedObj becomes null.
	/// </summary>
	internal static unsafe void ConvertElementToManaged(Element* nativeObj, ref Autodesk.Revit.DB.Element managedObj)
	{
		Autodesk.Revit.Proxy.DB.ElementProxy proxy = null;
		jvo(nativeObj, ref proxy);
		ImportElement(proxy, ref managedObj);
	}

	/// <summary>
	/// Returns the same address, typed as DBView, only when pObject is not null and npx accepts it
	/// together with the class from GetRuntimeClassRoot. Otherwise it returns null. The null test
	/// comes first, so npx is never called with a null object.
	/// </summary>
	internal static unsafe DBView* TryCastToView(AObject* pObject)
	{
		DBView* view;
		if (pObject != null && npx(pObject, GetRuntimeClassRoot()))
		{
			view = (DBView*)pObject;
		}
		else
		{
			view = null;
		}
		return view;
	}

	/// <summary>
	/// Follows the same two steps as ConvertElementToManaged, using jvn and ImportView for views.
	/// </summary>
	internal static unsafe void ConvertViewToManaged(DBView* nativeObj, ref Autodesk.Revit.DB.View managedObj)
	{
		Autodesk.Revit.Proxy.DB.ViewProxy proxy = null;
		jvn(nativeObj, ref proxy);
		ImportView(proxy, ref managedObj);
	}

	internal static unsafe NativeBlock107* ReturnPickHolderArg(NativeBlock107* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Passes the node as both arguments to kdk and never uses the allocator.
	/// </summary>
	internal static unsafe void ClearHandleNode(NativeCore.kg* _Al, NativeStd.kh* _Ptr)
	{
		kdk((NativeStd.mn*)_Ptr, (mo*)_Ptr);
	}

	internal static unsafe NativeStd.mn* ReturnMnArg(NativeStd.mn* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Calls nre with the count, 16 and a zero hint. Blocks obtained here are released through
	/// DeallocateBlock, which passes them to nrd.
	/// </summary>
	internal static unsafe NativeStd.kh* AllocateNodes(NativeCore.kg* _Al, ulong _Count)
	{
		return (NativeStd.kh*)nre(_Count, 16ul, 0L);
	}

	internal static unsafe NativeStd.mn* AsMnFromMj(NativeStd.mj* self)
	{
		return (NativeStd.mn*)self;
	}

	internal static unsafe NativeStd.apa* AsApaFromMj(NativeStd.mj* self)
	{
		return (NativeStd.apa*)self;
	}

	/// <summary>
	/// Reads the first 8 bytes of self as the stored pointer; the slot itself is not changed.
	/// </summary>
	internal static unsafe NativeStd.abu* ReadAbuPointer(NativeCore.abt* self)
	{
		ulong pointer = (ulong)(*(long*)self);
		return (NativeStd.abu*)pointer;
	}

	/// <summary>
	/// Same as AllocateNodes, but the caller's hint is passed to nre in place of 0.
	/// </summary>
	internal static unsafe NativeStd.kh* AllocateNodesWithHint(NativeCore.kg* self, ulong nObjects, void* hint)
	{
		return (NativeStd.kh*)nre(nObjects, 16ul, hint);
	}

	internal static unsafe NativeStd.apa* AsApaFromApd(NativeStd.apd* self)
	{
		return (NativeStd.apa*)self;
	}

	internal static unsafe NativeStd.abu** AsAbuSlot(NativeCore.abt* self)
	{
		return (NativeStd.abu**)self;
	}

	/// <summary>
	/// Works like ConvertElementToManaged, but the caller's proxy variable receives the
	/// intermediate proxy, so the caller keeps it after the call.
	/// </summary>
	internal static unsafe void ConvertElementWithProxy(Element* nativeObj, ref Autodesk.Revit.Proxy.DB.ElementProxy proxyObj, ref Autodesk.Revit.DB.Element managedObj)
	{
		jvo(nativeObj, ref proxyObj);
		ImportElement(proxyObj, ref managedObj);
	}

	internal static unsafe ARuntimeClass* GetRuntimeClassRoot()
	{
		return npw();
	}

	internal static unsafe void ConvertViewWithProxy(DBView* nativeObj, ref Autodesk.Revit.Proxy.DB.ViewProxy proxyObj, ref Autodesk.Revit.DB.View managedObj)
	{
		jvn(nativeObj, ref proxyObj);
		ImportView(proxyObj, ref managedObj);
	}

	internal static unsafe NativeStd.kh* ReturnHandleNodeArg(NativeStd.kh* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Swaps in the new pointer and returns the old one. For example, _Val holding A and _New_val
	/// holding B ends with _Val holding B and the call returning A. _New_val still holds B
	/// afterwards.
	/// </summary>
	internal static unsafe NativeStd.na* ExchangeNaPointer(NativeStd.na** _Val, NativeStd.na** _New_val)
	{
		long previous = *(long*)_Val;
		*(long*)_Val = *(long*)_New_val;
		return (NativeStd.na*)previous;
	}

	internal static unsafe void DestroyHandleNode(NativeCore.kg* self, NativeStd.kh* p)
	{
		kdk((NativeStd.mn*)p, (mo*)p);
	}

	internal static unsafe ElementId* ReturnElementIdArg(ElementId* _Val)
	{
		return _Val;
	}

	internal static unsafe void NoOpElementIdRelease(mo* _Al, ElementId* _Ptr)
	{
	}

	internal static unsafe NativeStd.mn* ReturnMnArgAlt(NativeStd.mn* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Runs kdk on the node, then frees its 16 bytes only when bit 0 of flags is set. The returned
	/// self must not be used after a freeing call.
	/// </summary>
	internal static unsafe void* ReleaseHandleNode(NativeStd.kh* self, uint flags)
	{
		kdk((NativeStd.mn*)self, (mo*)self);
		if ((flags & 1u) != 0u)
		{
			delete((void*)self, 16ul);
		}
		return (void*)self;
	}

	internal static unsafe void ClearHandleStorage(NativeStd.kh* self)
	{
		kdk((NativeStd.mn*)self, (mo*)self);
	}

	internal static unsafe void DeallocateAbuBlock(NativeCore.acg* _Al, NativeStd.abu* _Ptr, ulong _Count)
	{
		nrd((void*)_Ptr);
	}

	/// <summary>
	/// Pairs with DeallocateAbuBlock: memory from nre here goes back through nrd there.
	/// </summary>
	internal static unsafe NativeStd.abu* AllocateAbuBlocks(NativeCore.acg* _Al, ulong _Count)
	{
		return (NativeStd.abu*)nre(_Count, 16ul, 0L);
	}

	internal static unsafe NativeCore.acg* AsAcgFromAbt(NativeCore.abt* self)
	{
		return (NativeCore.acg*)self;
	}

	/// <summary>
	/// Returns true exactly when the 8 stored bytes are nonzero.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool HasPointerValue(NativeCore.abt* self)
	{
		int result;
		if (*(long*)self == 0L)
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		return result != 0;
	}

	internal static unsafe NativeStd.ach* AsAchFromAci(NativeStd.aci* self)
	{
		return (NativeStd.ach*)self;
	}

	internal static unsafe acj* AsAcjFromAci(NativeStd.aci* self)
	{
		return (acj*)self;
	}

	internal static unsafe void ClearMjNode(NativeStd.mj* self)
	{
		kdk((NativeStd.mn*)self, (mo*)self);
	}

	internal static unsafe NativeStd.abu** AsAbuSlotFromAbt(NativeCore.abt* self)
	{
		return (NativeStd.abu**)self;
	}

	internal static unsafe void DeallocateAcgBlock(NativeCore.acg* self, void* p, ulong count)
	{
		nrd(p);
	}

	internal static unsafe NativeStd.abu* AllocateAbuWithHint(NativeCore.acg* self, ulong nObjects, void* hint)
	{
		return (NativeStd.abu*)nre(nObjects, 16ul, hint);
	}

	internal static unsafe acj* AsAcjFromAcp(NativeStd.acp* self)
	{
		return (acj*)self;
	}

	internal static unsafe acj* AsAcjFromAciNode(NativeStd.aci* self)
	{
		return (acj*)self;
	}

	internal static unsafe mo* AsMoFromMj(NativeStd.mj* self)
	{
		return (mo*)self;
	}

	internal static unsafe acj* AsAcjFromAcpNode(NativeStd.acp* self)
	{
		return (acj*)self;
	}

	internal static unsafe mo* AsMoFromMv(NativeStd.mv* self)
	{
		return (mo*)self;
	}

	/// <summary>
	/// This is only the export half of ConvertElementToManaged, so a caller can run export and
	/// import (the next method) separately.
	/// </summary>
	internal static unsafe void ExportElementProxy(Element* nativeObj, ref Autodesk.Revit.Proxy.DB.ElementProxy managedObj)
	{
		jvo(nativeObj, ref managedObj);
	}

	internal static void ImportElementProxy(Autodesk.Revit.Proxy.DB.ElementProxy pProxyObj, ref Autodesk.Revit.DB.Element pPublicObj)
	{
		ImportElement(pProxyObj, ref pPublicObj);
	}

	internal static unsafe void ExportViewProxy(DBView* nativeObj, ref Autodesk.Revit.Proxy.DB.ViewProxy managedObj)
	{
		jvn(nativeObj, ref managedObj);
	}

	internal static void ImportViewProxy(Autodesk.Revit.Proxy.DB.ViewProxy pProxyObj, ref Autodesk.Revit.DB.View pPublicObj)
	{
		ImportView(pProxyObj, ref pPublicObj);
	}

	internal static unsafe NativeStd.na** ReturnNaSlot(NativeStd.na** _Arg)
	{
		return _Arg;
	}

	internal static unsafe void NoOpElementIdBind(mo* self, ElementId* p)
	{
	}

	internal static unsafe void NoOpNaRelease(NativeStd.na** _Obj)
	{
	}

	internal static unsafe ARuntimeClass** ReturnRuntimeClassSlot(ARuntimeClass** _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Stores the address of the caller's runtimeClass slot, not the class pointer inside it. The
	/// slot must therefore stay valid as long as self is used.
	/// </summary>
	internal static unsafe NativeStd.adb* AssignRuntimeClassPointer(NativeStd.adb* self, ARuntimeClass** runtimeClass)
	{
		*(ARuntimeClass***)self = runtimeClass;
		return self;
	}

	internal static unsafe ValueMover* ReturnMgArg(ValueMover* self)
	{
		return self;
	}

	internal static unsafe void NoOpAceRelease(NativeStd.ace** _Obj)
	{
	}

	internal static unsafe NativeStd.adc* ReturnAdcValue(NativeStd.adc* _Val)
	{
		return _Val;
	}

	internal static unsafe void NoOpAdcRelease(acj* _Al, NativeStd.adc* _Ptr)
	{
	}

	/// <summary>
	/// Same swap as ExchangeNaPointer, but the new value comes through a void** slot and is read as
	/// 8 bytes.
	/// </summary>
	internal static unsafe NativeStd.ace* ExchangeAcePointer(NativeStd.ace** _Val, void** _New_val)
	{
		long previous = *(long*)_Val;
		*(long*)_Val = *(long*)_New_val;
		return (NativeStd.ace*)previous;
	}

	internal static unsafe NativeStd.na* ExchangeNaPointerVoid(NativeStd.na** _Val, void** _New_val)
	{
		long previous = *(long*)_Val;
		*(long*)_Val = *(long*)_New_val;
		return (NativeStd.na*)previous;
	}

	internal static unsafe NativeStd.ach* ReturnAchValue(NativeStd.ach* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// This returns the pointer to the smaller value, and ties go to _Left. The
	/// comparison is unsigned: left 3 and right 5 give _Left, while left 0xFFFFFFFF and right 1
	/// give _Right.
	/// </summary>
	internal static unsafe uint* SelectSmallerUint(uint* _Left, uint* _Right)
	{
		// Both values are read as int and cast to uint, so the bits are unchanged and the
		// comparison is unsigned.
		uint* result;
		if ((uint)*(int*)_Right >= (uint)*(int*)_Left)
		{
			result = _Left;
		}
		else
		{
			result = _Right;
		}
		return result;
	}

	/// <summary>
	/// Orders runtime classes by their addresses as unsigned numbers and ignores self. Left 0x10
	/// with right 0x20 gives true, and the reverse gives false. Two slots holding the same class
	/// give false both ways, so neither sorts before the other.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsLessRuntimeClass(NativeStd.ade* self, ARuntimeClass** _Left, ARuntimeClass** _Right)
	{
		return (byte)((ulong)(*(long*)_Left) < (ulong)(*(long*)_Right) ? 1 : 0) != 0;
	}

	internal static unsafe NativeStd.ach* AsAchFromAciPtr(NativeStd.aci* self)
	{
		return (NativeStd.ach*)self;
	}

	internal static unsafe NativeStd.ade* AsAdeFromAci(NativeStd.aci* self)
	{
		return (NativeStd.ade*)self;
	}

	internal static unsafe NativeStd.ade* AsAdeFromAdf(NativeStd.adf* self)
	{
		return (NativeStd.ade*)self;
	}

	internal static unsafe mo* ReturnMoWithAllocator(mo* self, mo* _Al)
	{
		return self;
	}

	/// <summary>
	/// Copies nothing from other; self is returned unchanged.
	/// </summary>
	[System.Runtime.CompilerServices.SpecialName]
	internal static unsafe mo* AssignMoNode(mo* self, mo* other)
	{
		return self;
	}

	/// <summary>
	/// The tag only selects this overload and is not read; the call is the same as the two-argument
	/// ExportElementProxy.
	/// </summary>
	internal static unsafe void ExportElementProxy(Element* nativeObj, ref Autodesk.Revit.Proxy.DB.ElementProxy managedObj, _api_proxytype_tag_refclass tag)
	{
		jvo(nativeObj, ref managedObj);
	}

	internal static void ImportElementProxy(Autodesk.Revit.Proxy.DB.ElementProxy pProxyObj, ref Autodesk.Revit.DB.Element pPublicObj, _api_publictype_tag_commontype tag)
	{
		ImportElement(pProxyObj, ref pPublicObj);
	}

	internal static unsafe void ExportViewProxy(DBView* nativeObj, ref Autodesk.Revit.Proxy.DB.ViewProxy managedObj, _api_proxytype_tag_refclass tag)
	{
		jvn(nativeObj, ref managedObj);
	}

	internal static void ImportViewProxy(Autodesk.Revit.Proxy.DB.ViewProxy pProxyObj, ref Autodesk.Revit.DB.View pPublicObj, _api_publictype_tag_commontype tag)
	{
		ImportView(pProxyObj, ref pPublicObj);
	}

	internal static unsafe bool* ReturnBoolArg(bool* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// After the copy both slots hold the same pointer. Unlike the exchange helpers, the old value
	/// of _Obj is lost and not returned.
	/// </summary>
	internal static unsafe void CopyNaPointer(NativeStd.na** _Obj, NativeStd.na** source)
	{
		*(long*)_Obj = *(long*)source;
	}

	internal static unsafe ARuntimeClass** AsRuntimeClassSlot(NativeStd.adc* _Val)
	{
		return (ARuntimeClass**)_Val;
	}

	internal static unsafe NativeStd.ace** ReturnAceSlot(NativeStd.ace** _Arg)
	{
		return _Arg;
	}

	internal static unsafe NativeStd.adb* AssignAdbRuntimeClass(NativeStd.adb* self, ARuntimeClass** _This_arg)
	{
		*(ARuntimeClass***)self = _This_arg;
		return self;
	}

	internal static unsafe NativeStd.piecewise_construct_t* ReturnPiecewiseTag(NativeStd.piecewise_construct_t* _Arg)
	{
		return _Arg;
	}

	internal static unsafe NativeStd.adb* ReturnAdbArg(NativeStd.adb* _Arg)
	{
		return _Arg;
	}

	internal static unsafe ValueMover* ReturnMgArgAlt(ValueMover* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Forwards all five arguments, including the piecewise tag, to kfe without change.
	/// </summary>
	internal static unsafe void ConstructAdcPair(acj* _Al, NativeStd.adc* _Ptr, NativeStd.piecewise_construct_t* tag, NativeStd.adb* first, ValueMover* second)
	{
		kfe(_Al, _Ptr, tag, first, second);
	}

	internal static unsafe void CopyAcePointer(NativeStd.ace** _Obj, NativeStd.ace** source)
	{
		*(long*)_Obj = *(long*)source;
	}

	internal static unsafe NativeStd.ace** ReturnAceSlotArg(NativeStd.ace** _Arg)
	{
		return _Arg;
	}

	internal static unsafe void ReleaseAdcNode(acj* self, NativeStd.adc* p)
	{
	}

	internal static unsafe NativeStd.ach* ReturnAchArg(NativeStd.ach* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Ignores self and returns node unchanged.
	/// </summary>
	internal static unsafe NativeStd.apa* SelectApaFromMj(NativeStd.mj* self, NativeStd.apa* node)
	{
		return node;
	}

	/// <summary>
	/// Passes self to kfm twice, once viewed as ach and once as acj.
	/// </summary>
	internal static unsafe void ResetAciNode(NativeStd.aci* self)
	{
		kfm((NativeStd.ach*)self, (acj*)self);
	}

	/// <summary>
	/// Overwrites the first 8 bytes of self with the result of kfo, called on self viewed as acj.
	/// </summary>
	internal static unsafe void AssignAciFromAcj(NativeStd.aci* self)
	{
		*(long*)self = kfo((acj*)self);
	}

	internal static unsafe ValueMover* ReturnExactArgsTag(ValueMover* self, NativeStd._Exact_args_t tag)
	{
		return self;
	}

	/// <summary>
	/// A null proxy sets pPublicObj to null. Otherwise the creator registered for the proxy in
	/// PublicAPIRuntimeMap builds the object. When no creator is found, pPublicObj keeps whatever
	/// value the caller passed in. When the creator returns something that is not an Element, the
	/// as cast makes it null.
	/// </summary>
	internal static void ImportElement(Autodesk.Revit.Proxy.DB.ElementProxy pProxyObj, ref Autodesk.Revit.DB.Element pPublicObj)
	{
		if ((object)pProxyObj == null)
		{
			pPublicObj = null;
		}
		else
		{
			PublicAPICreator publicAPICreator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
			if ((object)publicAPICreator != null)
			{
				pPublicObj = (publicAPICreator(pProxyObj) as Autodesk.Revit.DB.Element);
			}
		}
	}

	/// <summary>
	/// Applies the same three outcomes as ImportElement, with the result cast to View.
	/// </summary>
	internal static void ImportView(Autodesk.Revit.Proxy.DB.ViewProxy pProxyObj, ref Autodesk.Revit.DB.View pPublicObj)
	{
		if ((object)pProxyObj == null)
		{
			pPublicObj = null;
		}
		else
		{
			PublicAPICreator publicAPICreator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
			if ((object)publicAPICreator != null)
			{
				pPublicObj = (publicAPICreator(pProxyObj) as Autodesk.Revit.DB.View);
			}
		}
	}

	internal static unsafe NativeStd.na** ReturnNaSlotArg(NativeStd.na** _Val)
	{
		return _Val;
	}

	/// <summary>
	/// The tag is not read; only _This_arg is stored in the first 8 bytes.
	/// </summary>
	internal static unsafe NativeStd.adb* AssignAdbArgs(NativeStd.adb* self, NativeStd._Exact_args_t tag, ARuntimeClass** _This_arg)
	{
		*(ARuntimeClass***)self = _This_arg;
		return self;
	}

	internal static unsafe NativeStd.ace** ReturnAceValue(NativeStd.ace** _Val)
	{
		return _Val;
	}

	internal static unsafe NativeStd.ace** ReturnAceArg(NativeStd.ace** _Arg)
	{
		return _Arg;
	}

	internal static unsafe mo* ReturnMoArg(mo* _Arg)
	{
		return _Arg;
	}

	internal static unsafe NativeStd._Zero_then_variadic_args_t* ReturnZeroVariadicTag(NativeStd._Zero_then_variadic_args_t* _Arg)
	{
		return _Arg;
	}

	internal static unsafe void CopyNaSlot(NativeStd.na** _Obj, NativeStd.na** source)
	{
		*(long*)_Obj = *(long*)source;
	}

	internal static unsafe NativeStd.adm* AssignAdmRuntimeClass(NativeStd.adm* self, ARuntimeClass** _Arg)
	{
		*(ARuntimeClass***)self = _Arg;
		return self;
	}

	internal static unsafe NativeStd.apa* ReturnApaArg(NativeStd.apa* _Arg)
	{
		return _Arg;
	}

	internal static unsafe NativeStd._One_then_variadic_args_t* ReturnOneVariadicTag(NativeStd._One_then_variadic_args_t* _Arg)
	{
		return _Arg;
	}

	internal static unsafe NativeStd.na** ReturnNaSlotPtr(NativeStd.na** _Arg)
	{
		return _Arg;
	}

	internal static unsafe NativeStd.ade* ReturnAdeArg(NativeStd.ade* _Arg)
	{
		return _Arg;
	}

	internal static unsafe void CopyAceSlot(NativeStd.ace** _Obj, NativeStd.ace** source)
	{
		*(long*)_Obj = *(long*)source;
	}

	internal static unsafe acj* ReturnAcjArg(acj* self)
	{
		return self;
	}

	/// <summary>
	/// Reads back the slot address that AssignAdbRuntimeClass or AssignAdbArgs stored.
	/// </summary>
	internal static unsafe ARuntimeClass** ReadAdbRuntimeClass(NativeStd.adb* _Tuple)
	{
		return *(ARuntimeClass***)_Tuple;
	}

	/// <summary>
	/// Reads the first 8 bytes of self as head and passes the container, head and value to kgo.
	/// CreateNaFromHandle below makes the identical call.
	/// </summary>
	internal static unsafe NativeStd.na* CreateNaFromElementId(NativeStd.mj* self, ElementId* _Val)
	{
		long head = *(long*)self;
		return kgo((mo*)self, head, _Val);
	}

	internal static unsafe NativeStd.ace* ExchangeAceValue(NativeStd.ace** _Val, NativeStd.ace** _New_val)
	{
		long previous = *(long*)_Val;
		*(long*)_Val = *(long*)_New_val;
		return (NativeStd.ace*)previous;
	}

	internal static unsafe NativeStd.adb* ReturnAdbValue(NativeStd.adb* _Arg)
	{
		return _Arg;
	}

	internal static unsafe NativeStd.na* CreateNaFromHandle(NativeStd.mj* self, ElementId* id)
	{
		long head = *(long*)self;
		return kgo((mo*)self, head, id);
	}

	internal static unsafe ElementId* ReturnElementIdPtr(ElementId* _Arg)
	{
		return _Arg;
	}

	internal static unsafe ARuntimeClass* GetBaseClass(ARuntimeClass* pClass)
	{
		return nqa(pClass);
	}

	internal static unsafe void NoOpSizedRelease(ulong size, void* pointer)
	{
	}

	/// <summary>
	/// Runs nlz on the string, then frees its 8 bytes only when bit 0 of flags is set, so 0 only
	/// cleans up and 1 also frees.
	/// </summary>
	internal static unsafe void* DestroyAString(AString* self, uint flags)
	{
		nlz(self);
		if ((flags & 1u) != 0u)
		{
			delete((void*)self, 8ul);
		}
		return (void*)self;
	}

	internal static unsafe NativeStd._Fake_proxy_ptr_impl* ReturnFakeProxyPtr(NativeStd._Fake_proxy_ptr_impl* self, NativeStd._Fake_allocator* allocator, NativeStd._Container_base0* container)
	{
		return self;
	}

	/// <summary>
	/// Returns long.MaxValue, which is 9223372036854775807.
	/// </summary>
	internal static long GetMaxSize()
	{
		long num = long.MaxValue;
		return num;
	}

	internal static unsafe void NoOpFakeProxyRelease(NativeStd._Fake_proxy_ptr_impl* self)
	{
	}

	internal static unsafe void NoOpContainerBaseRelease(NativeStd._Container_base0* self)
	{
	}

	internal static unsafe void delete(void* pointer, void* where, bi.__clr_placement_new_t tag)
	{
	}

	/// <summary>
	/// Ignores size and returns _Where, so the object is built in storage the caller already owns.
	/// The matching placement delete above does nothing.
	/// </summary>
	internal static unsafe void* AllocatePlacement(ulong size, void* _Where, bi.__clr_placement_new_t tag)
	{
		return _Where;
	}

	/// <summary>
	/// Zeroes only the first 4 bytes of self.
	/// </summary>
	internal static unsafe ReferenceCount* ResetReferenceCount(ReferenceCount* self)
	{
		*(int*)self = 0;
		return self;
	}

	/// <summary>
	/// The cast keeps the bit pattern, so sid 0xFFFFFFFF is stored as -1 and reads back as
	/// 0xFFFFFFFF when read as uint.
	/// </summary>
	internal static unsafe SlogData.SessionID* AssignSessionId(SlogData.SessionID* self, uint sid)
	{
		*(int*)self = (int)sid;
		return self;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal static unsafe NativeStd.filesystem.path* MoveFilesystemPath(NativeStd.filesystem.path* self, NativeStd.filesystem.path* other)
	{
		// Passes both paths to kvw, each viewed as ava, and returns self.
		kvw((NativeStd.ava*)self, (NativeStd.ava*)other);
		return self;
	}

	/// <summary>
	/// Each of the fourteen named warning kinds maps to the ErrorType of the same name. Any other
	/// value, including one added to WarningType later, becomes Unknown.
	/// </summary>
	internal static AddInError.ErrorType MapWarningToErrorType(WarningType warningType)
	{
		switch (warningType)
		{
		case WarningType.FileDoesNotExist:
			return AddInError.ErrorType.FileDoesNotExist;
		case WarningType.InvalidApplication:
			return AddInError.ErrorType.InvalidApplication;
		case WarningType.ApplicationNotInitialized:
			return AddInError.ErrorType.ApplicationNotInitialized;
		case WarningType.ApplicationTooNew:
			return AddInError.ErrorType.ApplicationTooNew;
		case WarningType.InvalidCommand:
			return AddInError.ErrorType.InvalidCommand;
		case WarningType.CommandNotInitialized:
			return AddInError.ErrorType.CommandNotInitialized;
		case WarningType.CommandError:
			return AddInError.ErrorType.CommandError;
		case WarningType.CommandTooNew:
			return AddInError.ErrorType.CommandTooNew;
		case WarningType.FailedException:
			return AddInError.ErrorType.FailedException;
		case WarningType.InvalidPage:
			return AddInError.ErrorType.InvalidPage;
		case WarningType.PageNotInitialized:
			return AddInError.ErrorType.PageNotInitialized;
		case WarningType.PermissionDenied:
			return AddInError.ErrorType.PermissionDenied;
		case WarningType.MissingResource:
			return AddInError.ErrorType.MissingResource;
		case WarningType.InvalidResource:
			return AddInError.ErrorType.InvalidResource;
		default:
			return AddInError.ErrorType.Unknown;
		}
	}

	internal static void releaseUIApplicationSingletons()
	{
		Autodesk.Revit.UI.UIApplication.ReleaseUIApplicationSingleton();
	}

	/// <summary>
	/// Throws when the tab's entry in RibbonItemDictionary already has newPanelName as a key. For
	/// example, newPanelName "Tools" gives the message "The panel with name Tools already exists!",
	/// with "newPanelName" as the parameter name.
	/// </summary>
	internal static void VerifyPanelNameExclusive(string tabId, string newPanelName)
	{
		if (Autodesk.Revit.UI.UIApplication.RibbonItemDictionary[tabId].ContainsKey(newPanelName))
		{
			string text = "The panel with name " + newPanelName;
			string value = " already exists!";
			throw new Autodesk.Revit.Exceptions.ArgumentException(new Autodesk.Revit.Exceptions.FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Objects\\APIUIApplicationHandwritten.cpp", 283, "`anonymous-namespace'::verifyPanelNameExclusive"), text + value, "newPanelName");
		}
	}

	/// <summary>
	/// Only AddIns and Analyze are accepted; each is mapped to its ribbon tab name and looked up
	/// through FindTab. Any other enum value throws ArgumentException.
	/// </summary>
	internal static Autodesk.Windows.RibbonTab GetTargetTab(Autodesk.Revit.UI.Tab tab)
	{
		switch (tab)
		{
		case Autodesk.Revit.UI.Tab.AddIns:
		{
			string tabName = "Add-Ins";
			return RevitRibbonControl.RibbonControl.FindTab(tabName);
		}
		case Autodesk.Revit.UI.Tab.Analyze:
		{
			string tabName = "Analyze";
			return RevitRibbonControl.RibbonControl.FindTab(tabName);
		}
		default:
			throw new Autodesk.Revit.Exceptions.ArgumentException(new Autodesk.Revit.Exceptions.FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Objects\\APIUIApplicationHandwritten.cpp", 300, "`anonymous-namespace'::getTargetTab"), "Unexpected tab", "tab");
		}
	}

	/// <summary>
	/// Null throws ArgumentNullException. The names "Add-Ins" and "Analyze" return null here and
	/// are not looked up. Any other name must already be a key of RibbonItemDictionary, or the
	/// method throws ArgumentException.
	/// </summary>
	internal static Autodesk.Windows.RibbonTab GetTargetTab(string tabName)
	{
		if (tabName == null)
		{
			throw new Autodesk.Revit.Exceptions.ArgumentNullException(new Autodesk.Revit.Exceptions.FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Objects\\APIUIApplicationHandwritten.cpp", 311, "`anonymous-namespace'::getTargetTab"), "tabName");
		}
		if (!(tabName == "Add-Ins") && !(tabName == "Analyze"))
		{
			if (Autodesk.Revit.UI.UIApplication.RibbonItemDictionary.ContainsKey(tabName))
			{
				return RevitRibbonControl.RibbonControl.FindTab(tabName);
			}
			throw new Autodesk.Revit.Exceptions.ArgumentException(new Autodesk.Revit.Exceptions.FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Objects\\APIUIApplicationHandwritten.cpp", 318, "`anonymous-namespace'::getTargetTab"), "Unexpected tab.", "tabName");
		}
		return null;
	}

	/// <summary>
	/// A null tab gives null, not an empty list. Otherwise the panels under the tab's Id are copied
	/// into a new list, so changes to the list do not touch the dictionary.
	/// </summary>
	internal static List<Autodesk.Revit.UI.RibbonPanel> GetRibbonPanelsForTab(Autodesk.Windows.RibbonTab targetTab)
	{
		if (null == (object)targetTab)
		{
			return null;
		}
		List<Autodesk.Revit.UI.RibbonPanel> list = new List<Autodesk.Revit.UI.RibbonPanel>();
		foreach (Autodesk.Revit.UI.RibbonPanel item in Autodesk.Revit.UI.UIApplication.RibbonItemDictionary[targetTab.Id].Values)
		{
			list.Add(item);
		}
		return list;
	}

	internal static unsafe void ReleasePostCommandHandler(NativeHost.PostCommandHandler* self)
	{
		nsl((IPostCommandHandler*)self);
	}

	/// <summary>
	/// Reads the stored manifest pointer without clearing it. PeekAddInManifest below does the
	/// same, so the holder keeps ownership in both cases.
	/// </summary>
	internal static unsafe AddInManifest* GetAddInManifest(ath* self)
	{
		return *(AddInManifest**)self;
	}

	internal static unsafe AddInManifest* PeekAddInManifest(ath* self)
	{
		return *(AddInManifest**)self;
	}

	/// <summary>
	/// Skips work when the slot is null. Otherwise nrx runs and then the 48-byte manifest is freed.
	/// The slot is zeroed in both cases, so a repeated call does nothing.
	/// </summary>
	internal static unsafe void DestroyAddInManifest(ath* self)
	{
		AddInManifest* manifest = *(AddInManifest**)self;
		if (manifest != null)
		{
			nrx(manifest);
			delete((void*)manifest, 48ul);
		}
		*(long*)self = 0L;
	}

	/// <summary>
	/// Overwrites the slot without releasing any manifest it held; DestroyAddInManifest should run
	/// first when the slot is not empty.
	/// </summary>
	internal static unsafe ath* AssignAddInManifest(ath* self, AddInManifest* p)
	{
		*(AddInManifest**)self = p;
		return self;
	}

	internal static unsafe KeyboardShortcut* GetKeyboardShortcut(NativeBlock073* self)
	{
		return *(KeyboardShortcut**)self;
	}

	internal static unsafe NativeBlock073* AssignKeyboardShortcut(NativeBlock073* self, KeyboardShortcut* p)
	{
		*(KeyboardShortcut**)self = p;
		return self;
	}

	internal static unsafe crs_impl.avq* ResetPointerHolder(crs_impl.avq* self)
	{
		*(long*)self = 0L;
		return self;
	}

	internal static unsafe void NoOpAvsRelease(NativeCore.avs* self)
	{
	}

	internal static unsafe void NoOpAvtRelease(NativeCore.avt* self)
	{
	}

	/// <summary>
	/// Returns true exactly when kkj returns false for self and other.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsNotContained(NativeCore.avu* self, NativeCore.avs* other)
	{
		return (byte)(!kkj(self, other) ? 1 : 0) != 0;
	}

	internal static unsafe NativeBlock065* AssignPostCommandHandler(NativeBlock065* self, IPostCommandHandler* p)
	{
		*(IPostCommandHandler**)self = p;
		return self;
	}

	internal static unsafe ExternalCommand* GetExternalCommand(NativeBlock012* self)
	{
		return *(ExternalCommand**)self;
	}

	internal static unsafe NativeBlock061* AssignDropHandler(NativeBlock061* self, IDropHandler* p)
	{
		*(IDropHandler**)self = p;
		return self;
	}

	/// <summary>
	/// Adds n times 8 bytes to the stored base pointer. For example, base 0x1000 with n 3 gives
	/// 0x1018, and n -1 gives 0xFF8.
	/// </summary>
	internal static unsafe NativeBlock012* OffsetAvvPointer(awp* self, int n)
	{
		return (NativeBlock012*)(n * 8L + *(long*)self);
	}

	/// <summary>
	/// Unlike DestroyAddInManifest, there is no null check here, so self must point to a manifest.
	/// nrx runs first, and the 48 bytes are freed only when bit 0 of flags is set.
	/// </summary>
	internal static unsafe void* DestroyAddInManifestBlock(AddInManifest* self, uint flags)
	{
		nrx(self);
		if ((flags & 1u) != 0u)
		{
			delete((void*)self, 48ul);
		}
		return (void*)self;
	}

	internal static unsafe NativeStd.ats* ResetAtsPointer(NativeStd.ats* self)
	{
		*(long*)self = 0L;
		return self;
	}

	internal static unsafe NativeStd.atr* ResetAtrPointer(NativeStd.atr* self)
	{
		*(long*)self = 0L;
		return self;
	}

	internal static unsafe NativeStd.awx** AsAwxSlot(NativeCore.aww* self)
	{
		return (NativeStd.awx**)self;
	}

	internal static unsafe NativeStd.awx* GetAwxPointer(NativeCore.aww* self)
	{
		return *(NativeStd.awx**)self;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool HasAwxPointer(NativeCore.aww* self)
	{
		int result;
		if (*(long*)self == 0L)
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		return result != 0;
	}

	internal static unsafe NativeCore.aww* ResetAwwPointer(NativeCore.aww* self)
	{
		*(long*)self = 0L;
		return self;
	}

	internal static unsafe void NoOpAwzRelease(NativeCore.awz* self)
	{
	}

	internal static unsafe void NoOpAvuRelease(NativeCore.avu* self)
	{
	}

	internal static unsafe NativeStd.axa* ResetAxaPointer(NativeStd.axa* self)
	{
		*(long*)self = 0L;
		return self;
	}

	internal static unsafe SlogRL.Read* GetSlogReadPointer(awi* self)
	{
		return *(SlogRL.Read**)self;
	}

	internal static unsafe SlogRL.DP* GetSlogDpPointer(awj* self)
	{
		return *(SlogRL.DP**)self;
	}

	internal static unsafe NativeStd.awy** AsAwySlot(NativeCore.awo* self)
	{
		return (NativeStd.awy**)self;
	}

	internal static unsafe NativeStd.awy* GetAwyPointer(NativeCore.awo* self)
	{
		return *(NativeStd.awy**)self;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool HasAwyPointer(NativeCore.awo* self)
	{
		int result;
		if (*(long*)self == 0L)
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		return result != 0;
	}

	internal static unsafe NativeBlock012* GetAvvPointer(awp* self)
	{
		return *(NativeBlock012**)self;
	}

	/// <summary>
	/// The list argument is not used; only node is stored in the first 8 bytes. The atr and axa
	/// overloads below behave the same way.
	/// </summary>
	internal static unsafe NativeStd.ats* ResetAtsPointer(NativeStd.ats* self, NativeStd.axq* node, NativeStd.axr* list)
	{
		*(NativeStd.axq**)self = node;
		return self;
	}

	internal static unsafe NativeStd.atr* ResetAtrPointer(NativeStd.atr* self, NativeStd.axq* node, NativeStd.axr* list)
	{
		*(NativeStd.axq**)self = node;
		return self;
	}

	internal static unsafe void NoOpAxvRelease(NativeCore.axv* self)
	{
	}

	internal static unsafe NativeCore.axv* ResetAxvPointer(NativeCore.axv* self)
	{
		*(long*)self = 0L;
		return self;
	}

	internal static unsafe NativeStd.awx** AsAwxSlotFromAww(NativeCore.aww* self)
	{
		return (NativeStd.awx**)self;
	}

	/// <summary>
	/// Follows the same pattern as FreeIfAllocated, but calls kol with the address before nrd. The
	/// slot is zeroed last, so a second call skips both calls.
	/// </summary>
	internal static unsafe void ReleaseAwwStorage(NativeCore.aww* self)
	{
		ulong pointer = (ulong)(*(long*)self);
		int notNull;
		if (pointer == 0uL)
		{
			notNull = 0;
		}
		else
		{
			notNull = 1;
		}
		if ((byte)notNull != 0)
		{
			long address = (long)pointer;
			kol(address);
			nrd(*(long*)self);
			*(long*)self = 0L;
		}
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsEqualAtrPointer(NativeStd.atr* self, NativeStd.atr* _Right)
	{
		// Compares only the 8 stored bytes, so two holders are equal when they point to the same
		// node.
		return (byte)(*(long*)self == *(long*)_Right ? 1 : 0) != 0;
	}

	internal static unsafe NativeStd.axa* ResetAxaPointer(NativeStd.axa* self, NativeStd.axq* _Pnode, NativeStd.axr* _Plist)
	{
		*(NativeStd.axq**)self = _Pnode;
		return self;
	}

	internal static unsafe NativeStd.awy** AsAwySlotFromAwo(NativeCore.awo* self)
	{
		return (NativeStd.awy**)self;
	}

	internal static unsafe void DeallocateAwxBlock(NativeCore.ayc* _Al, NativeStd.awx* _Ptr, ulong _Count)
	{
		nrd((void*)_Ptr);
	}

	internal static unsafe NativeCore.ayc* AsAycFromAww(NativeCore.aww* self)
	{
		return (NativeCore.ayc*)self;
	}

	internal static unsafe void DeallocateRawAyc(NativeCore.ayc* self, void* p, ulong count)
	{
		nrd(p);
	}

	/// <summary>
	/// Starts from an all-zero Guid, lets kho fill it, and then always overwrites managedObj with
	/// the result.
	/// </summary>
	internal static unsafe void ConvertGuidToManaged(GUIDvalue* nativeObj, ref Guid managedObj)
	{
		Guid value = default(Guid);
		kho(nativeObj, ref value);
		managedObj = value;
	}

	internal static unsafe void ConvertStringCollection(ICollection<string> managedObj, crs_impl.avq* nativeObj, AString* nullNotAllowedParamName, Autodesk.Revit.Proxy.Exceptions.FunctionIdProxy functionIdProxy)
	{
		ICollection<string> value = null;
		// Hands managedObj, the native holder, the parameter name used for null checks and the
		// function id to kni, together with a local that starts as null.
		kni(managedObj, ref value, nativeObj, nullNotAllowedParamName, functionIdProxy);
	}

	internal static unsafe void DestroyAwxNode(NativeCore.ayc* _Al, NativeStd.awx* _Ptr)
	{
		// Runs kol on the node viewed as azj; the allocator is not used.
		kol((NativeStd.azj*)_Ptr);
	}

	internal static unsafe NativeStd.axr* ReturnAxrPtr(NativeStd.axr* _Val)
	{
		return _Val;
	}

	internal static unsafe NativeStd.axr* ReturnAxrList(NativeStd.axr* _Val)
	{
		return _Val;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal static unsafe NativeStd.ayf* AssignAyfNode(NativeStd.ayf* self, NativeStd.ayf* other)
	{
		// Copies nothing from other and returns self unchanged; AssignAyeNode below is the same.
		return self;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal static unsafe NativeStd.aye* AssignAyeNode(NativeStd.aye* self, NativeStd.aye* other)
	{
		return self;
	}

	internal static unsafe void DeallocateAywBlock(NativeCore.ayq* _Al, NativeStd.awy* _Ptr, ulong _Count)
	{
		nrd((void*)_Ptr);
	}

	internal static unsafe NativeStd.awy* AllocateAywBlocks(NativeCore.ayq* _Al, ulong _Count)
	{
		// Passes 24 to nre where the other allocation helpers pass 16. Blocks from here go back
		// through DeallocateAywBlock.
		return (NativeStd.awy*)nre(_Count, 24ul, 0L);
	}

	internal static unsafe NativeBlock011* GetAyaFromAyr(NativeStd70.ayr* self)
	{
		// Reads the first 8 bytes of self as the stored pointer without changing the slot.
		return *(NativeBlock011**)self;
	}

	internal static unsafe NativeBlock012* GetAvvFromAys(NativeStd70.ays* self)
	{
		return *(NativeBlock012**)self;
	}

	internal static unsafe NativeStd.awx* AllocateAwxBlocks(NativeCore.ayc* _Al, ulong _Count)
	{
		// Blocks from here are released through DeallocateAwxBlock, which passes them to nrd.
		return (NativeStd.awx*)nre(_Count, 16ul, 0L);
	}

	internal static unsafe NativeCore.ayq* AsAyqFromAwo(NativeCore.awo* self)
	{
		// Only reinterprets the address of self; no memory is read.
		return (NativeCore.ayq*)self;
	}
}
