/*
 * Static helpers on the partial class Module1 that connect native memory with managed Revit UI API
 * objects. Many unsafe helpers treat the first 8 bytes of a native struct as one pointer-sized
 * long. Reset helpers write zero there, copy helpers move it, equality helpers compare it, and
 * value-address helpers add 32 to it. Take and move helpers read that long and then zero the
 * source, so only one slot keeps the pointer. The managed helpers register public/proxy type pairs
 * with PublicAPITypeMap, wrap proxies in new public objects, convert proxies to public objects
 * through creators looked up in PublicAPIRuntimeMap (null in gives null out), and forward event
 * dispatch, observer calls and GUID marshaling to other Module1 members.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Security;
using System.Security.Permissions;

internal partial class Module1
{
	/// <summary>
	/// Returns the negation of Module1.mfs, so the result is true exactly when mfs returns false;
	/// the U1 attribute marshals the bool as a single byte.
	/// </summary>
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal unsafe static bool IsDifferent(crs.aan* b,  crs.yr* x)
	{
		return !Module1.mfs(b, x);
	}
	/// <summary>
	/// Zeroes only the first 8 bytes of the struct in place and returns the same pointer so the
	/// call can be chained; any bytes past offset 8 keep their old values.
	/// </summary>
	internal unsafe static crs_impl.hf* ResetHf(crs_impl.hf* b)
	{
		*(long*)b = 0L;
		return b;
	}
	/// <summary>
	/// Same in-place zeroing of the leading 8 bytes, returning the pointer it was given.
	/// </summary>
	internal unsafe static std.ccm* ResetCcm(std.ccm* b)
	{
		*(long*)b = 0L;
		return b;
	}
	internal unsafe static std.ccl* ResetCcl(std.ccl* b)
	{
		*(long*)b = 0L;
		return b;
	}
	internal unsafe static std.ahm* ResetAhm(std.ahm* b)
	{
		*(long*)b = 0L;
		return b;
	}
	/// <summary>
	/// Has an empty body, so calling it leaves the pointed-to memory unchanged.
	/// </summary>
	internal unsafe static void ReleaseCdo(crs.cdo* b)
	{
	}
	internal unsafe static void ReleaseCdj(crs.cdj* b)
	{
	}
	/// <summary>
	/// Hands the same address, reinterpreted as std.cdp*, to Module1.mgc, then returns the original
	/// std.ccl* pointer.
	/// </summary>
	internal unsafe static std.ccl* DestroyCcl(std.ccl* b)
	{
		Module1.mgc((std.cdp*)b);
		return b;
	}
	internal unsafe static std.cdp* ResetCdp(std.cdp* b)
	{
		*(long*)b = 0L;
		return b;
	}
	/// <summary>
	/// Only reinterprets the struct address; nothing is read. CdlGetNode, by contrast, dereferences
	/// the stored value.
	/// </summary>
	internal unsafe static std.cdn** CdlAsNodePointer(crs.cdl* b)
	{
		return (std.cdn**)b;
	}
	/// <summary>
	/// Reads the 8-byte value stored at b and returns it as a node pointer, which is null when the
	/// slot holds zero; CdlHasNode tests this case.
	/// </summary>
	internal unsafe static std.cdn* CdlGetNode(crs.cdl* b)
	{
		return (std.cdn*)(*(long*)b);
	}
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal unsafe static bool CdlHasNode(crs.cdl* b)
	{
		bool flag;
		if (*(long*)b == 0L)
		{
			flag = false;
		}
		else
		{
			flag = true;
		}
		return flag;
	}
	internal unsafe static crs.cdl* ResetCdl(crs.cdl* b)
	{
		*(long*)b = 0L;
		return b;
	}
	/// <summary>
	/// Copies only the leading 8 bytes from b into e and returns e, the destination.
	/// </summary>
	internal unsafe static std.ccm* CopyCdqToCcm(std.cdq* b,  std.ccm* e)
	{
		*(long*)e = *(long*)b;
		return e;
	}
	internal unsafe static void ReleaseAan(crs.aan* b)
	{
	}
	internal unsafe static std.ahm* DestroyAhm(std.ahm* b)
	{
		Module1.mgl((std.aho*)b);
		return b;
	}
	/// <summary>
	/// Treats the stored long as a base address and returns the address 32 bytes past it, for
	/// example 0x1000 gives 0x1020. A zero slot yields address 32, not null, so check the slot
	/// before using the result.
	/// </summary>
	internal unsafe static ElementId* AhmValueAddress(std.ahm* b)
	{
		return (ElementId*)(*(long*)b + 32L);
	}
	internal unsafe static std.aho* ResetAho(std.aho* b)
	{
		*(long*)b = 0L;
		return b;
	}
	internal unsafe static std.ahm* CopyMjToAhm(std.mj* b,  std.ahm* e)
	{
		*(long*)e = *(long*)b;
		return e;
	}
	/// <summary>
	/// Stores the address A_0 into the first 8 bytes of b; A_1 is not read.
	/// </summary>
	internal unsafe static std.ccm* InitCcmFromNode(std.ccm* b, std.cdr* A_0, std.cds* A_1)
	{
		*(long*)b = (long)A_0;
		return b;
	}
	internal unsafe static std.ccl* InitCclFromNode(std.ccl* b, std.cdr* A_0, std.cds* A_1)
	{
		*(long*)b = (long)A_0;
		return b;
	}
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal unsafe static bool CclEquals(std.ccl* b, std.ccl* _Right)
	{
		bool flag;
		if (*(long*)b == *(long*)_Right)
		{
			flag = true;
		}
		else
		{
			flag = false;
		}
		return flag;
	}
	/// <summary>
	/// Same offset rule as AhmValueAddress: stored address plus 32, typed as std.cdk*.
	/// </summary>
	internal unsafe static std.cdk* CclValueAddress(std.ccl* b)
	{
		return (std.cdk*)(*(long*)b + 32L);
	}
	/// <summary>
	/// Writes _Pnode into the first 8 bytes; _Plist is not read.
	/// </summary>
	internal unsafe static std.cdp* InitCdpFromNode(std.cdp* b,  std.cdr* _Pnode,  std.cds* _Plist)
	{
		*(long*)b = (long)_Pnode;
		return b;
	}
	internal unsafe static void ReleaseCdt(crs.cdt* b)
	{
	}
	internal unsafe static crs.cdt* ResetCdt(crs.cdt* b)
	{
		*(long*)b = 0L;
		return b;
	}
	internal unsafe static std.cdn** CdlAsNodeArray(crs.cdl* b)
	{
		return (std.cdn**)b;
	}
	/// <summary>
	/// Does nothing when the slot is zero. Otherwise it passes the stored address to Module1.miy
	/// (as both std.cds* and cdu*) and then to Module1.nrd. Zeroing the slot last makes a second
	/// call a no-op.
	/// </summary>
	internal unsafe static void FreeCdlNode(crs.cdl* b)
	{
		ulong node = (ulong)(*(long*)b);
		if (node != 0UL)
		{
			long address = (long)node;
			Module1.miy((std.cds*)address, (cdu*)address);
			Module1.nrd((void*)(*(long*)b));
			*(long*)b = 0L;
		}
	}
	/// <summary>
	/// Empty body; neither argument is touched.
	/// </summary>
	internal unsafe static void ReleaseCdsNode(std.cds* b,  std.cdr* _Ptr)
	{
	}
	internal unsafe static std.cds* CdqAsCds(std.cdq* b)
	{
		return (std.cds*)b;
	}
	internal unsafe static cdu* CdqAsCdu(std.cdq* b)
	{
		return (cdu*)b;
	}
	/// <summary>
	/// Same 8-byte copy as CopyCdqToCcm, into a std.ccl destination.
	/// </summary>
	internal unsafe static std.ccl* CopyCdqToCcl(std.cdq* b,  std.ccl* e)
	{
		*(long*)e = *(long*)b;
		return e;
	}
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal unsafe static bool AhmEquals(std.ahm* b, std.ahm* _Right)
	{
		bool flag;
		if (*(long*)b == *(long*)_Right)
		{
			flag = true;
		}
		else
		{
			flag = false;
		}
		return flag;
	}
	internal unsafe static std.ahm* CopyMjToAhmAlt(std.mj* b,  std.ahm* e)
	{
		*(long*)e = *(long*)b;
		return e;
	}
	/// <summary>
	/// Only _Ptr is passed on to Module1.nrd.
	/// </summary>
	internal unsafe static void FreeCdwBlock(crs.cdw* _Al, std.cdn* _Ptr,  ulong _Count)
	{
		Module1.nrd((void*)_Ptr);
	}
	internal unsafe static crs.cdw* CdlAsCdw(crs.cdl* b)
	{
		return (crs.cdw*)b;
	}
	internal unsafe static cdu* CdxAsCdu(std.cdx* b)
	{
		return (cdu*)b;
	}
	internal unsafe static std.cds* CdqAsCdsPointer(std.cdq* b)
	{
		return (std.cds*)b;
	}
	/// <summary>
	/// Forwards p alone to Module1.nrd.
	/// </summary>
	internal unsafe static void FreeCdwRaw(crs.cdw* b, void* p,  ulong __unnamed001)
	{
		Module1.nrd(p);
	}
	/// <summary>
	/// Module1.kho fills a local default Guid, and only then is it assigned to managedObj. If kho
	/// throws, the caller's Guid keeps its previous value.
	/// </summary>
	internal unsafe static void MarshalGuidOut(GUIDvalue* nativeObj, ref  System.Guid managedObj)
	{
		System.Guid guid = default(System.Guid);
		Module1.kho(nativeObj, ref  guid);
		 System.Guid guid2 = guid;
		managedObj = guid2;
	}
	/// <summary>
	/// Passes the node address to Module1.miy as both std.cds* and cdu*; no memory is released
	/// here.
	/// </summary>
	internal unsafe static void DestroyCdwNode(crs.cdw* _Al, std.cdn* _Ptr)
	{
		Module1.miy((std.cds*)_Ptr, (cdu*)_Ptr);
	}
	internal unsafe static std.cds* CdsIdentity(std.cds* _Val)
	{
		return _Val;
	}
	internal unsafe static std.cds* CdsIdentityCopy(std.cds* _Val)
	{
		return _Val;
	}
	/// <summary>
	/// Passes the count, the constant 16 (the same size DeleteCdnNode gives to Module1.delete) and
	/// a null hint to Module1.nre, and returns the result as a node pointer.
	/// </summary>
	internal unsafe static std.cdn* AllocateCdwNodes(crs.cdw* _Al,  ulong _Count)
	{
		return (std.cdn*)Module1.nre(_Count, 16UL, (void*)null);
	}
	/// <summary>
	/// Same call to Module1.nre, but the caller's hint is forwarded instead of null.
	/// </summary>
	internal unsafe static std.cdn* AllocateCdwNodesHint(crs.cdw* b, ulong nObjects, void* hint)
	{
		return (std.cdn*)Module1.nre(nObjects, 16UL, hint);
	}
	internal unsafe static cdu* CdqAsCduPointer(std.cdq* b)
	{
		return (cdu*)b;
	}
	internal unsafe static cdu* CdxAsCduPointer(std.cdx* b)
	{
		return (cdu*)b;
	}
	/// <summary>
	/// Unlike MarshalGuidOut, kho writes straight into proxyObj, which is then copied to
	/// managedObj, so both refs end up with the same value.
	/// </summary>
	internal unsafe static void MarshalGuidPair(GUIDvalue* nativeObj, ref  System.Guid proxyObj, ref  System.Guid managedObj)
	{
		Module1.kho(nativeObj, ref  proxyObj);
		 System.Guid guid = proxyObj;
		 System.Guid guid2 = guid;
		managedObj = guid2;
	}
	/// <summary>
	/// Returns the old slot value and stores the new one; *_New_val is left unchanged. Example:
	/// *_Val = A and *_New_val = B leaves *_Val = B and returns A. These are plain reads and writes
	/// with no synchronization.
	/// </summary>
	internal unsafe static std.cdr* ExchangeNodePointer(std.cdr** _Val, std.cdr** _New_val)
	{
		long result = *(long*)_Val;
		*(long*)_Val = *(long*)_New_val;
		return (std.cdr*)result;
	}
	internal unsafe static void DestroyCdwNodeAlt(crs.cdw* b, std.cdn* p)
	{
		Module1.miy((std.cds*)p, (cdu*)p);
	}
	internal unsafe static void ReleaseNodePointer(std.cdr** _Obj)
	{
	}
	internal unsafe static std.cdk* CdkIdentity(std.cdk* _Val)
	{
		return _Val;
	}
	/// <summary>
	/// Same exchange as ExchangeNodePointer, except the new value is read through a void**.
	/// </summary>
	internal unsafe static std.cdr* ExchangeNodeVoid(std.cdr** _Val, void** _New_val)
	{
		long result = *(long*)_Val;
		*(long*)_Val = *(long*)_New_val;
		return (std.cdr*)result;
	}
	/// <summary>
	/// Always calls Module1.miy on the node. Module1.delete with size 16 runs only when bit 0 of
	/// A_0 is set: A_0 = 1 or 3 frees the node, A_0 = 0 or 2 does not. b is returned in both cases,
	/// so after freeing it points to released memory.
	/// </summary>
	internal unsafe static void* DeleteCdnNode(std.cdn* b,  uint A_0)
	{
		Module1.miy((std.cds*)b, (cdu*)b);
		if ((A_0 & 1) != 0)
		{
			Module1.delete((void*)b, 16UL);
		}
		return b;
	}
	internal unsafe static void DestroyCdnNode(std.cdn* b)
	{
		Module1.miy((std.cds*)b, (cdu*)b);
	}
	internal unsafe static std.azw* CdqAsAzw(std.cdq* b)
	{
		return (std.azw*)b;
	}
	/// <summary>
	/// Runs the same Module1.miy call on the struct at b.
	/// </summary>
	internal unsafe static void DestroyCdq(std.cdq* b)
	{
		Module1.miy((std.cds*)b, (cdu*)b);
	}
	internal unsafe static std.azw* CeeAsAzw(std.cee* b)
	{
		return (std.azw*)b;
	}
	/// <summary>
	/// Unlike the other GUID helpers, the caller's Guid is passed directly to kho with no
	/// intermediate copy.
	/// </summary>
	internal unsafe static void MarshalGuidIn(GUIDvalue* nativeObj, ref  System.Guid managedObj)
	{
		Module1.kho(nativeObj, ref  managedObj);
	}
	internal unsafe static ElementId* ElementIdIdentity(ElementId* _Arg)
	{
		return _Arg;
	}
	internal unsafe static AString* CdkAsAString(std.cdk* _Val)
	{
		return (AString*)_Val;
	}
	internal unsafe static std.cdr** NodePointerIdentity(std.cdr** _Arg)
	{
		return _Arg;
	}
	/// <summary>
	/// Forwards all five arguments unchanged to Module1.mjg.
	/// </summary>
	internal unsafe static void ConstructCdkPiecewise(cdu* _Al, std.cdk* _Ptr, std.piecewise_construct_t* b, std.ayz* e, std.mg* h)
	{
		Module1.mjg(_Al, _Ptr, b, e, h);
	}
	internal unsafe static void AssignNodePointer(std.cdr** _Obj, std.cdr** b)
	{
		*(long*)_Obj = *(long*)b;
	}
	internal unsafe static std.cdr** NodePointerRef(std.cdr** _Arg)
	{
		return _Arg;
	}
	/// <summary>
	/// Same forwarding as ConstructCdkPiecewise, but to Module1.mjj with a std.aza argument.
	/// </summary>
	internal unsafe static void ConstructCdkPiecewiseAlt(cdu* _Al, std.cdk* _Ptr, std.piecewise_construct_t* b, std.aza* e, std.mg* h)
	{
		Module1.mjj(_Al, _Ptr, b, e, h);
	}
	/// <summary>
	/// Stores the value Module1.mjl returns for this address, viewed as cdu*, into the first 8
	/// bytes of the struct.
	/// </summary>
	internal unsafe static void ResetCdqCount(std.cdq* b)
	{
		*(long*)b = (long)Module1.mjl((cdu*)b);
	}
	internal unsafe static std.cdr** NodePointerValue(std.cdr** _Val)
	{
		return _Val;
	}
	internal unsafe static std.cdr** NodePointerArg(std.cdr** _Arg)
	{
		return _Arg;
	}
	internal unsafe static void AssignNodePointerAlt(std.cdr** _Obj, std.cdr** b)
	{
		*(long*)_Obj = *(long*)b;
	}
	internal unsafe static cdu* CduIdentity(cdu* b)
	{
		return b;
	}
	/// <summary>
	/// Placement-delete overload: empty body, frees nothing.
	/// </summary>
	internal unsafe static void delete(void* A_0, void* A_1, ai.__clr_placement_new_t A_2)
	{
	}
	/// <summary>
	/// Placement-new overload: allocates nothing, ignores the size and returns _Where as given. The
	/// later new/delete pairs differ only in the tag type.
	/// </summary>
	internal unsafe static void* @new(ulong __unnamed000, void* _Where, ai.__clr_placement_new_t __unnamed002)
	{
		return _Where;
	}
	/// <summary>
	/// Module1.mkb fills the managed add-in object, which starts as null, from the native
	/// application pointer. The add-in is added for regression only when it is not internal and is
	/// reported available; because of short-circuit evaluation, availability is not checked for
	/// internal add-ins.
	/// </summary>
	internal unsafe static void addExternalApplicationForRegression(ExternalApplication* externalApplication)
	{
		Autodesk.RevitAddIns.RevitAddInApplication revitAddInApplication = null;
		Module1.mkb(externalApplication, ref  revitAddInApplication);
		if (!AddInManagerUtils.getInstance().isInternalAddIn(revitAddInApplication) && AddInManagerUtils.getInstance().isAddInAvailableForRegression(revitAddInApplication))
		{
			AddInManagerUtils.getInstance().addAddInForRegression(revitAddInApplication);
		}
	}
	/// <summary>
	/// Reads the stored manifest pointer without clearing it, unlike TakeManifestPointer.
	/// </summary>
	internal unsafe static AddInManifest* GetManifestPointer(ath* b)
	{
		return (AddInManifest*)(*(long*)b);
	}
	internal unsafe static ExternalApplication* GetExternalApplicationPointer(NativeBlock011* b)
	{
		return (ExternalApplication*)(*(long*)b);
	}
	internal unsafe static ExternalApplication* GetExternalApplicationPointerAlt(NativeBlock011* b)
	{
		return (ExternalApplication*)(*(long*)b);
	}
	/// <summary>
	/// Indexes an array of 8-byte slots: the stored base plus n*8. Example: base 0x2000 and n = 3
	/// give 0x2018. A negative n yields addresses below the base.
	/// </summary>
	internal unsafe static ath* OffsetManifestPointer(cfc* b,  int n)
	{
		return (ath*)(n * 8L + *(long*)b);
	}
	/// <summary>
	/// Same 8-byte slot indexing as OffsetManifestPointer, over the stored base of an axk.
	/// </summary>
	internal unsafe static NativeBlock011* OffsetExternalApplicationPointer(axk* b,  int n)
	{
		return (NativeBlock011*)(n * 8L + *(long*)b);
	}
	internal unsafe static long TicksValue(std.chrono.btz* b)
	{
		return *(long*)b;
	}
	/// <summary>
	/// count is a number of 8-byte elements, so count = 4 copies 32 bytes. Buffer.MemoryCopy takes
	/// the source first, so data moves from fromObj into toObj. The bool argument is not used.
	/// </summary>
	internal unsafe static void CopyMemory(void* toObj, void* fromObj,  ulong count,  [MarshalAs(UnmanagedType.U1)] bool __unnamed003)
	{
		Buffer.MemoryCopy(fromObj, toObj, count * 8UL, count * 8UL);
	}
	internal unsafe static ath* GetManifestHandle(cfc* b)
	{
		return (ath*)(*(long*)b);
	}
	internal unsafe static NativeBlock011* GetExternalApplicationHandle(axk* b)
	{
		return (NativeBlock011*)(*(long*)b);
	}
	/// <summary>
	/// Reads o, zeroes o, then writes the value into b, so the pointer ends up held only by b.
	/// Because the write comes after the clear, b == o still keeps the pointer.
	/// </summary>
	internal unsafe static ath* MoveManifestHandle(ath* b, ath* o)
	{
		AddInManifest* addInManifest = (AddInManifest*)(*(long*)o);
		*(long*)o = 0L;
		*(long*)b = (long)addInManifest;
		return b;
	}
	/// <summary>
	/// Returns the stored pointer and zeroes the slot, so the caller becomes its only holder.
	/// </summary>
	internal unsafe static AddInManifest* TakeManifestPointer(ath* b)
	{
		AddInManifest* addInManifest = (AddInManifest*)(*(long*)b);
		*(long*)b = 0L;
		return addInManifest;
	}
	/// <summary>
	/// Integer division truncates toward zero: 25000 gives 2 and -25000 gives -2.
	/// </summary>
	internal unsafe static std.chrono.btz* DurationToTicks(std.chrono.btz* b, std.chrono.avo* _Dur)
	{
		*(long*)b = *(long*)_Dur / 10000L;
		return b;
	}
	internal unsafe static ath* ManifestHandleIdentity(ath* _Arg)
	{
		return _Arg;
	}
	/// <summary>
	/// Forwards to Module1.nmt, reinterpreting the six char* arguments as ushort*; both types are
	/// 16 bits wide in C#, so no data is converted.
	/// </summary>
	internal unsafe static void FormatAString(AString* b,  char* fmt,  char* e,  char* h,  char* l,  char* n,  char* o,  char* p)
	{
		Module1.nmt(b, fmt, (ushort*)e, (ushort*)h, (ushort*)l, (ushort*)n, (ushort*)o, (ushort*)p);
	}
	/// <summary>
	/// Copies the long at _Val into the first 8 bytes of b and returns b.
	/// </summary>
	internal unsafe static std.chrono.btz* AssignTicks(std.chrono.btz* b, long* _Val)
	{
		*(long*)b = *_Val;
		return b;
	}
	internal unsafe static long GetDurationTicks(std.chrono.avo* b)
	{
		return *(long*)b;
	}
	/// <summary>
	/// Same 8-byte assignment, for a std.chrono.avo target.
	/// </summary>
	internal unsafe static std.chrono.avo* AssignDuration(std.chrono.avo* b, long* _Val)
	{
		*(long*)b = *_Val;
		return b;
	}
	internal unsafe static void delete(void* A_0, void* A_1, k.__clr_placement_new_t A_2)
	{
	}
	internal unsafe static void* @new(ulong __unnamed000, void* _Where, k.__clr_placement_new_t __unnamed002)
	{
		return _Where;
	}
	internal unsafe static void delete(void* A_0, void* A_1, at.__clr_placement_new_t A_2)
	{
	}
	internal unsafe static void* @new(ulong __unnamed000, void* _Where, at.__clr_placement_new_t __unnamed002)
	{
		return _Where;
	}
	internal unsafe static void delete(void* A_0, void* A_1, am.__clr_placement_new_t A_2)
	{
	}
	internal unsafe static void* @new(ulong __unnamed000, void* _Where, am.__clr_placement_new_t __unnamed002)
	{
		return _Where;
	}
	internal unsafe static void delete(void* A_0, void* A_1, j.__clr_placement_new_t A_2)
	{
	}
	internal unsafe static void* @new(ulong __unnamed000, void* _Where, j.__clr_placement_new_t __unnamed002)
	{
		return _Where;
	}
	/// <summary>
	/// Hands the journal string unchanged to
	/// UIFrameworkServices.ExternalCommandHelper.onJournalPlayback.
	/// </summary>
	internal static void onCustomRibbonButtonPlayBack(string journalStr)
	{
		UIFrameworkServices.ExternalCommandHelper.onJournalPlayback(journalStr);
	}
	internal unsafe static void delete(void* A_0, void* A_1, bb.__clr_placement_new_t A_2)
	{
	}
	internal unsafe static void* @new(ulong __unnamed000, void* _Where, bb.__clr_placement_new_t __unnamed002)
	{
		return _Where;
	}
	internal unsafe static void delete(void* A_0, void* A_1, ab.__clr_placement_new_t A_2)
	{
	}
	internal unsafe static void* @new(ulong __unnamed000, void* _Where, ab.__clr_placement_new_t __unnamed002)
	{
		return _Where;
	}
	internal unsafe static void delete(void* A_0, void* A_1, au.__clr_placement_new_t A_2)
	{
	}
	internal unsafe static void* @new(ulong __unnamed000, void* _Where, au.__clr_placement_new_t __unnamed002)
	{
		return _Where;
	}
	/// <summary>
	/// Passes the wrapper address, reinterpreted as ATaskDialog*, to Module1.ocr.
	/// </summary>
	internal unsafe static void ReleaseTaskDialogWrapper(ae.APITaskDialogWrapper* b)
	{
		Module1.ocr((ATaskDialog*)b);
	}
	/// <summary>
	/// Reads the observer pointer, zeroes the slot and returns the pointer, transferring it to the
	/// caller.
	/// </summary>
	internal unsafe static ATaskDialogObserver* TakeTaskDialogObserver(cgd* b)
	{
		long observer = *(long*)b;
		*(long*)b = 0L;
		return (ATaskDialogObserver*)observer;
	}
	/// <summary>
	/// Overwrites the slot with p without reading the previous value.
	/// </summary>
	internal unsafe static cgd* SetTaskDialogObserver(cgd* b, ATaskDialogObserver* p)
	{
		*(long*)b = (long)p;
		return b;
	}
	internal unsafe static ATaskDialogImpl* GetTaskDialogImpl(cge* b)
	{
		return (ATaskDialogImpl*)(*(long*)b);
	}
	/// <summary>
	/// Writes the 16-bit char into the first 2 bytes of the struct; U2 marshals it as a 2-byte
	/// unsigned value.
	/// </summary>
	internal unsafe static BlockTimerCondition* SetBlockTimerCondition(BlockTimerCondition* b, [MarshalAs(UnmanagedType.U2)] char condition)
	{
		*(char*)b = condition;
		return b;
	}
	/// <summary>
	/// Passes sender, native args, managed args and handler delegate to Module1.mnm and returns its
	/// code unchanged; the next two methods do the same through mno and mnp.
	/// </summary>
	internal unsafe static EventReturnCode.Enum DispatchCanExecute(object sender, CanExecuteEventArgs* eventArgs, Autodesk.Revit.UI.Events.CanExecuteEventArgs pManagedArgs,  Delegate handlers)
	{
		return Module1.mnm(sender, eventArgs, pManagedArgs, handlers);
	}
	internal unsafe static EventReturnCode.Enum DispatchExecuted(object sender,  ExecutedEventArgs* eventArgs, Autodesk.Revit.UI.Events.ExecutedEventArgs pManagedArgs,  Delegate handlers)
	{
		return Module1.mno(sender, eventArgs, pManagedArgs, handlers);
	}
	internal unsafe static EventReturnCode.Enum DispatchBeforeExecuted(object sender, BeforeExecutedEventArgs* eventArgs, Autodesk.Revit.UI.Events.BeforeExecutedEventArgs pManagedArgs,  Delegate handlers)
	{
		return Module1.mnp(sender, eventArgs, pManagedArgs, handlers);
	}
	internal unsafe static cho* ResetCho(cho* b)
	{
		*(long*)b = 0L;
		return b;
	}
	/// <summary>
	/// Returns the stored 8-byte value as a BlockTimer pointer without clearing it.
	/// </summary>
	internal unsafe static BlockTimer* GetBlockTimer(cho* b)
	{
		return (BlockTimer*)(*(long*)b);
	}
	internal unsafe static BlockTimer* GetBlockTimerAlt(cho* b)
	{
		return (BlockTimer*)(*(long*)b);
	}
	/// <summary>
	/// Uses the result of Module1.odw() as the first argument to odg. RemoveObserverFromPrimary
	/// passes the same odw() result to odf, so adds and removes must use the same
	/// Primary/Secondary/Tertiary variant to reach the same first argument.
	/// </summary>
	internal unsafe static void AddObserverToPrimary(ObserverId id, hs* pObserver)
	{
		Module1.odg(Module1.odw(), id, pObserver);
	}
	internal unsafe static void RemoveObserverFromPrimary(ObserverId id, hs* pObserver)
	{
		Module1.odf(Module1.odw(), id, pObserver);
	}
	/// <summary>
	/// Same pairing as the Primary helpers, but keyed on Module1.odv().
	/// </summary>
	internal unsafe static void AddObserverToSecondary(ObserverId id, hs* pObserver)
	{
		Module1.odg(Module1.odv(), id, pObserver);
	}
	internal unsafe static void RemoveObserverFromSecondary(ObserverId id, hs* pObserver)
	{
		Module1.odf(Module1.odv(), id, pObserver);
	}
	/// <summary>
	/// Same pairing again, keyed on Module1.odx().
	/// </summary>
	internal unsafe static void AddObserverToTertiary(ObserverId id, hs* pObserver)
	{
		Module1.odg(Module1.odx(), id, pObserver);
	}
	internal unsafe static void RemoveObserverFromTertiary(ObserverId id, hs* pObserver)
	{
		Module1.odf(Module1.odx(), id, pObserver);
	}
	internal unsafe static void delete(void* A_0, void* A_1, bp.__clr_placement_new_t A_2)
	{
	}
	internal unsafe static void* @new(ulong __unnamed000, void* _Where, bp.__clr_placement_new_t __unnamed002)
	{
		return _Where;
	}
	/// <summary>
	/// Registers the creator for proxyType with PublicAPIRuntimeMap and returns b so registrations
	/// can be chained; RegisterTypeMap does the same for a type pair.
	/// </summary>
	internal unsafe static PublicAPIMapsInitializer* RegisterRuntimeMap(PublicAPIMapsInitializer* b, Type proxyType,  PublicAPICreator creator)
	{
		PublicAPIRuntimeMap.registerPublicRuntimeMap(proxyType, creator);
		return b;
	}
	internal unsafe static PublicAPIMapsInitializer* RegisterTypeMap(PublicAPIMapsInitializer* b, Type publicType,  Type proxyType)
	{
		PublicAPITypeMap.registerPublicTypeMap(publicType, proxyType);
		return b;
	}
	/// <summary>
	/// Wraps the proxy in a new UIControlledApplication; no null check is made here.
	/// </summary>
	internal static object UIControlledApplication_UIControlledApplicationProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.UIControlledApplication(pProxy);
	}
	/// <summary>
	/// Records only the public-to-proxy type pair; this method does not register the creator
	/// function.
	/// </summary>
	internal static void RegisterUIControlledApplicationMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.UIControlledApplicationProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.UIControlledApplication), type);
	}
	internal static void ConvertUIApplicationToPublic(Autodesk.Revit.Proxy.UI.UIApplicationProxy pProxyObj, ref Autodesk.Revit.UI.UIApplication pPublicObj)
	{
		Module1.ConvertUIApplicationToPublicCore(pProxyObj, ref pPublicObj);
	}
	/// <summary>
	/// The tag argument only selects the overload; it is not read, and the call goes to the same
	/// core method.
	/// </summary>
	internal static void ConvertUIApplicationToPublic(Autodesk.Revit.Proxy.UI.UIApplicationProxy pProxyObj, ref Autodesk.Revit.UI.UIApplication pPublicObj,  _api_publictype_tag_commontype __unnamed002)
	{
		Module1.ConvertUIApplicationToPublicCore(pProxyObj, ref pPublicObj);
	}
	/// <summary>
	/// Null in gives null out. If no creator is found, pPublicObj is not assigned and keeps the
	/// caller's value. If the creator returns something other than a UIApplication, the as cast
	/// stores null.
	/// </summary>
	internal static void ConvertUIApplicationToPublicCore(Autodesk.Revit.Proxy.UI.UIApplicationProxy pProxyObj, ref Autodesk.Revit.UI.UIApplication pPublicObj)
	{
		if (pProxyObj == null)
		{
			pPublicObj = null;
			return;
		}
		PublicAPICreator publicAPICreator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
		if (publicAPICreator != null)
		{
			pPublicObj = (publicAPICreator(pProxyObj) as Autodesk.Revit.UI.UIApplication);
		}
	}
	/// <summary>
	/// Empty body; the event args pointer is not read.
	/// </summary>
	internal unsafe static void apiUIManagedDocumentRaiseOnEvent(RevitEventArgs* __unnamed000)
	{
	}
	internal static void ConvertDocumentToPublic(Autodesk.Revit.Proxy.DB.DocumentProxy pProxyObj, ref Autodesk.Revit.DB.Document pPublicObj)
	{
		Module1.ConvertDocumentToPublicCore(pProxyObj, ref pPublicObj);
	}
	internal static void ConvertRevitCommandIdToPublic(Autodesk.Revit.Proxy.UI.RevitCommandIdProxy pProxyObj, ref Autodesk.Revit.UI.RevitCommandId pPublicObj)
	{
		Module1.ConvertRevitCommandIdToPublicCore(pProxyObj, ref pPublicObj);
	}
	/// <summary>
	/// Copies the bool unchanged in either direction; the tagged overloads below behave the same
	/// way.
	/// </summary>
	internal static void ConvertBoolToPublic([MarshalAs(UnmanagedType.U1)] bool pProxyObj, ref bool pPublicObj)
	{
		pPublicObj = pProxyObj;
	}
	internal static void ConvertBoolToProxy([MarshalAs(UnmanagedType.U1)] bool pPublicObj, ref bool pProxyObj)
	{
		pProxyObj = pPublicObj;
	}
	internal static void ConvertElementIdCollectionToPublic(ICollection<Autodesk.Revit.Proxy.DB.ElementIdProxy> pProxyObj, ref ICollection<Autodesk.Revit.DB.ElementId> pPublicObj)
	{
		// Supplies a default icollection tag, which only selects the core overload.
		_api_publictype_tag_icollection _api_publictype_tag_icollection = default(_api_publictype_tag_icollection);
		Module1.ConvertElementIdCollectionCore(pProxyObj, ref pPublicObj, _api_publictype_tag_icollection);
	}
	internal static void ConvertDocumentToPublic(Autodesk.Revit.Proxy.DB.DocumentProxy pProxyObj, ref Autodesk.Revit.DB.Document pPublicObj,  _api_publictype_tag_commontype __unnamed002)
	{
		Module1.ConvertDocumentToPublicCore(pProxyObj, ref pPublicObj);
	}
	internal static void ConvertRevitCommandIdToPublic(Autodesk.Revit.Proxy.UI.RevitCommandIdProxy pProxyObj, ref Autodesk.Revit.UI.RevitCommandId pPublicObj,  _api_publictype_tag_commontype __unnamed002)
	{
		Module1.ConvertRevitCommandIdToPublicCore(pProxyObj, ref pPublicObj);
	}
	internal static void ConvertBoolToPublic([MarshalAs(UnmanagedType.U1)] bool proxyObj, ref bool publicObj,  _api_publictype_tag_implicit __unnamed002)
	{
		publicObj = proxyObj;
	}
	internal static void ConvertBoolToProxy([MarshalAs(UnmanagedType.U1)] bool publicObj, ref bool proxyObj,  _api_publictype_tag_implicit __unnamed002)
	{
		proxyObj = publicObj;
	}
	/// <summary>
	/// Null gives null. Otherwise a List sized to Count is filled in enumeration order, each
	/// element converted by Module1.jrw starting from null. Every result is added, even null, so
	/// output count equals input count. The enumerator is disposed in finally; if jrw throws,
	/// publicCollection already holds the partly filled list.
	/// </summary>
	internal static void ConvertElementIdCollectionCore(ICollection<Autodesk.Revit.Proxy.DB.ElementIdProxy> proxyCollection, ref ICollection<Autodesk.Revit.DB.ElementId> publicCollection,  _api_publictype_tag_icollection __unnamed002)
	{
		if (proxyCollection == null)
		{
			publicCollection = null;
			return;
		}
		publicCollection = new List<Autodesk.Revit.DB.ElementId>(proxyCollection.Count);
		IEnumerator<Autodesk.Revit.Proxy.DB.ElementIdProxy> enumerator = proxyCollection.GetEnumerator();
		try
		{
			while (enumerator.MoveNext())
			{
				Autodesk.Revit.Proxy.DB.ElementIdProxy current = enumerator.Current;
				Autodesk.Revit.DB.ElementId element = null;
				Module1.jrw(current, ref element);
				publicCollection.Add(element);
			}
		}
		finally
		{
			if (enumerator != null)
			{
				enumerator.Dispose();
			}
		}
	}
	/// <summary>
	/// Same rules as ConvertUIApplicationToPublicCore: null gives null, a missing creator leaves
	/// pPublicObj unchanged, and a result of the wrong type becomes null.
	/// </summary>
	internal static void ConvertDocumentToPublicCore(Autodesk.Revit.Proxy.DB.DocumentProxy pProxyObj, ref Autodesk.Revit.DB.Document pPublicObj)
	{
		if (pProxyObj == null)
		{
			pPublicObj = null;
			return;
		}
		PublicAPICreator publicAPICreator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
		if (publicAPICreator != null)
		{
			pPublicObj = (publicAPICreator(pProxyObj) as Autodesk.Revit.DB.Document);
		}
	}
	/// <summary>
	/// Same three cases as the Document conversion, cast to RevitCommandId.
	/// </summary>
	internal static void ConvertRevitCommandIdToPublicCore(Autodesk.Revit.Proxy.UI.RevitCommandIdProxy pProxyObj, ref Autodesk.Revit.UI.RevitCommandId pPublicObj)
	{
		if (pProxyObj == null)
		{
			pPublicObj = null;
			return;
		}
		PublicAPICreator publicAPICreator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
		if (publicAPICreator != null)
		{
			pPublicObj = (publicAPICreator(pProxyObj) as Autodesk.Revit.UI.RevitCommandId);
		}
	}
	internal unsafe static void delete(void* A_0, void* A_1, ah.__clr_placement_new_t A_2)
	{
	}
	internal unsafe static void* @new(ulong __unnamed000, void* _Where, ah.__clr_placement_new_t __unnamed002)
	{
		return _Where;
	}
	/// <summary>
	/// Wraps the proxy in a new AddLinkDialog; no null check is made here.
	/// </summary>
	internal static object AddLinkDialog_AddLinkDialogProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.AddLinkDialog(pProxy);
	}
	internal static void RegisterAddLinkDialogMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.AddLinkDialogProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.AddLinkDialog), type);
	}
	/// <summary>
	/// Records only the type pair for the theme manager; this method registers no creator.
	/// </summary>
	internal static void RegisterUIThemeManagerMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.UIThemeManagerProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.UIThemeManager), type);
	}
	/// <summary>
	/// Each Creator below wraps its proxy argument in the named public type, and each Register
	/// method records that public/proxy pair in PublicAPITypeMap.
	/// </summary>
	internal static object ApplicationClosingEventArgs_ApplicationClosingEventArgsProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.Events.ApplicationClosingEventArgs(pProxy);
	}
	internal static void RegisterApplicationClosingEventArgsMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.Events.ApplicationClosingEventArgsProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.ApplicationClosingEventArgs), type);
	}
	internal static object ColorSelectionDialog_ColorSelectionDialogProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.ColorSelectionDialog(pProxy);
	}
	internal static void RegisterColorSelectionDialogMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.ColorSelectionDialogProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.ColorSelectionDialog), type);
	}
	internal static object MenuItem_MenuItemProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.MenuItem(pProxy);
	}
	internal static void RegisterMenuItemMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.MenuItemProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.MenuItem), type);
	}
	internal static object CommandMenuItem_CommandMenuItemProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.CommandMenuItem(pProxy);
	}
	internal static void RegisterCommandMenuItemMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.CommandMenuItemProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.CommandMenuItem), type);
	}
	internal static object SubMenuItem_SubMenuItemProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.SubMenuItem(pProxy);
	}
	internal static void RegisterSubMenuItemMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.SubMenuItemProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.SubMenuItem), type);
	}
	internal static object SeparatorItem_SeparatorItemProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.SeparatorItem(pProxy);
	}
	internal static void RegisterSeparatorItemMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.SeparatorItemProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.SeparatorItem), type);
	}
	internal static object ContextMenu_ContextMenuProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.ContextMenu(pProxy);
	}
	internal static void RegisterContextMenuMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.ContextMenuProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.ContextMenu), type);
	}
	/// <summary>
	/// Three cases: null gives null. A public object that also implements IContextMenuCreatorProxy
	/// hands back its own base proxy. Any other object gets a wrapper built by
	/// MapOfManagedWrapperCreators for the IContextMenuCreator interface. If the wrapper is not an
	/// IContextMenuCreatorBase, the as cast yields null.
	/// </summary>
	internal static void ConvertContextMenuCreatorToProxy(Autodesk.Revit.UI.IContextMenuCreator pPublic, ref Autodesk.Revit.Proxy.UI.IContextMenuCreatorBase pProxy)
	{
		if (pPublic == null)
		{
			pProxy = null;
			return;
		}
		Autodesk.Revit.UI.IContextMenuCreatorProxy contextMenuCreatorProxy = pPublic as Autodesk.Revit.UI.IContextMenuCreatorProxy;
		if (null != contextMenuCreatorProxy)
		{
			pProxy = contextMenuCreatorProxy.getProxyAsIContextMenuCreatorBase();
			return;
		}
		pProxy = (MapOfManagedWrapperCreators.createManagedWrapper(pPublic, typeof(Autodesk.Revit.UI.IContextMenuCreator)) as Autodesk.Revit.Proxy.UI.IContextMenuCreatorBase);
	}
	internal static object ContextMenuManager_ContextMenuManagerProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.ContextMenuManager(pProxy);
	}
	internal static void RegisterContextMenuManagerMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.ContextMenuManagerProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.ContextMenuManager), type);
	}
	internal static object DialogBoxShowingEventArgs_DialogBoxShowingEventArgsProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs(pProxy);
	}
	internal static void RegisterDialogBoxShowingMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.Events.DialogBoxShowingEventArgsProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs), type);
	}
	internal static object MessageBoxShowingEventArgs_MessageBoxShowingEventArgsProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.Events.MessageBoxShowingEventArgs(pProxy);
	}
	internal static void RegisterMessageBoxShowingMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.Events.MessageBoxShowingEventArgsProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.MessageBoxShowingEventArgs), type);
	}
	internal static object TaskDialogShowingEventArgs_TaskDialogShowingEventArgsProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.Events.TaskDialogShowingEventArgs(pProxy);
	}
	internal static void RegisterTaskDialogShowingMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.Events.TaskDialogShowingEventArgsProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.TaskDialogShowingEventArgs), type);
	}
	internal static object DisplayingOptionsDialogEventArgs_DisplayingOptionsDialogEventArgsProxy_Creator(object pProxy)
	{
		return new Autodesk.Revit.UI.Events.DisplayingOptionsDialogEventArgs(pProxy);
	}
	internal static void RegisterDisplayingOptionsDialogMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.Events.DisplayingOptionsDialogEventArgsProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.DisplayingOptionsDialogEventArgs), type);
	}
	/// <summary>
	/// Records only the type pair for DocTestHandlersUtil; no creator is registered here.
	/// </summary>
	internal static void RegisterDocTestHandlersUtilMap()
	{
		Type type = typeof(Autodesk.Revit.Proxy.UI.DocTestHandlersUtilProxy);
		PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.DocTestHandlersUtil), type);
	}
}
