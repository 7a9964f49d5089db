/*
 * Unsafe helpers that treat native objects as raw pointer-sized slots: most read, write, swap or
 * compare the first eight bytes of the object passed in, reinterpret one native pointer type as
 * another, or forward to native routines such as nqc, nre, nlz, kol, nmt and kuu. Storage for
 * nodes, entries, wide-character and byte buffers is obtained through nre, @new or kxl, and
 * released through nrd, kpx, kol, nlz and delete. The managed side covers marshalling: GUIDs go
 * through kho, string collections are copied into a new List, and UI views pass from native to
 * proxy via lbl and then to the public UIView type. The UIView slot helpers share one state: a
 * slot holding either zero or a UIView pointer, which DeleteUIView destroys and ReleaseUIView
 * hands back.
 */
using Autodesk.Revit.Proxy.UI;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;

internal partial class Module1
{
    /// <summary>
    /// Writes into result the source's first eight bytes after passing them through nqc, and
    /// returns result so the call can be chained. CopyHandle further down copies the same field
    /// without nqc.
    /// </summary>
    internal static unsafe NativeStd70.atx* CopyHandleValue(axk* source, NativeStd70.atx* result)
    {
        *(long*)result = nqc(*(long*)source);
        return result;
    }

    internal static unsafe NativeStd70.atw* CopyWideHandleValue(awp* source, NativeStd70.atw* result)
    {
        *(long*)result = nqc(*(long*)source);
        return result;
    }

    /// <summary>
    /// Stores the NativeBlock011 address as the slot's whole value. It overwrites whatever was
    /// there without releasing it, so any earlier pointer must already be handled by the caller.
    /// </summary>
    internal static unsafe NativeStd70.atx* StoreAppHandle(NativeStd70.atx* self, NativeBlock011* _Ptr)
    {
        *(long*)self = (long)_Ptr;
        return self;
    }

    internal static unsafe NativeStd70.atw* StoreCommandHandle(NativeStd70.atw* self, NativeBlock012* _Ptr)
    {
        *(long*)self = (long)_Ptr;
        return self;
    }

    /// <summary>
    /// Forwards to nre with an element size of 16 bytes, so nObjects = 4 asks nre for room for four
    /// 16-byte nodes. The allocator object self is not read.
    /// </summary>
    internal static unsafe NativeStd.awx* AllocateNodes(NativeCore.ayc* self, ulong nObjects, void* hint)
    {
        return (NativeStd.awx*)nre(nObjects, 16ul, hint);
    }

    /// <summary>
    /// Hands p to nrd. The count argument is not passed on, so the release depends only on the
    /// pointer.
    /// </summary>
    internal static unsafe void DeallocateNodes(NativeCore.ayq* self, void* p, ulong count)
    {
        nrd(p);
    }

    /// <summary>
    /// Same as AllocateNodes but with 24-byte elements; blocks from here are released per entry
    /// through kpx in ReleaseEntry or ReleaseEntryNode.
    /// </summary>
    internal static unsafe NativeStd.awy* AllocateEntries(NativeCore.ayq* self, ulong nObjects, void* hint)
    {
        return (NativeStd.awy*)nre(nObjects, 24ul, hint);
    }

    internal static unsafe ayu* AsByteOwner(NativeStd.ayw* self)
    {
        return (ayu*)self;
    }

    internal static unsafe ayu* ToByteOwner(NativeStd.ayw* self)
    {
        return (ayu*)self;
    }

    internal static unsafe ExternalCommand** GetCommandSlot(ExternalCommand** _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// The char* arguments are cast to ushort* for nmt. Both are 16-bit units, so the text is
    /// passed through unchanged; only the pointer type differs. The number argument goes to nmt
    /// between the format and the first string.
    /// </summary>
    internal static unsafe void FormatWideStringNine(AString* target, char* fmt, uint number, char* arg1, char* arg2, char* arg3, char* arg4, char* arg5, char* arg6)
    {
        nmt(target, fmt, number, (ushort*)arg1, (ushort*)arg2, (ushort*)arg3, (ushort*)arg4, (ushort*)arg5, (ushort*)arg6);
    }

    internal static unsafe ExternalApplication** GetApplicationSlot(ExternalApplication** _Arg)
    {
        return _Arg;
    }

    internal static unsafe void FormatWideStringThree(AString* target, char* fmt, char* arg1, char* arg2)
    {
        nmt(target, fmt, (ushort*)arg1, (ushort*)arg2);
    }

    /// <summary>
    /// kho fills proxyObj from the native GUID, then the value is copied into managedObj. Guid is a
    /// struct, so both refs end up holding equal but independent values.
    /// </summary>
    internal static unsafe void MarshalGuidOut(GUIDvalue* nativeObj, ref System.Guid proxyObj, ref System.Guid managedObj)
    {
        kho(nativeObj, ref proxyObj);
        var copy = proxyObj;
        var value = copy;
        managedObj = value;
    }

    internal static unsafe void FormatWideStringFour(AString* target, char* fmt, char* arg1, char* arg2, char* arg3)
    {
        nmt(target, fmt, (ushort*)arg1, (ushort*)arg2, (ushort*)arg3);
    }

    internal static unsafe void FormatWideStringTwo(AString* target, char* fmt, char* arg1)
    {
        nmt(target, fmt, (ushort*)arg1);
    }

    internal static unsafe NativeStd.awx* GetNodePointer(NativeStd.awx* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Destroys one 24-byte entry through kpx; the allocator argument plays no part.
    /// </summary>
    internal static unsafe void ReleaseEntry(NativeCore.ayq* _Al, NativeStd.awy* _Ptr)
    {
        kpx(_Ptr);
    }

    internal static unsafe AString* GetStringPointer(AString* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Stores the AString address in the slot's first eight bytes, so GetPairFirst can later read
    /// the same pointer back.
    /// </summary>
    internal static unsafe NativeStd.ayz* InitPairFirst(NativeStd.ayz* self, AString* value)
    {
        *(long*)self = (long)value;
        return self;
    }

    internal static unsafe AString* GetStringRef(AString* _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.aza* InitPairSecond(NativeStd.aza* self, AString* value)
    {
        *(long*)self = (long)value;
        return self;
    }

    /// <summary>
    /// Hands the node storage to kol after reinterpreting it as the list type; FreeNodeList and
    /// DeleteNodes use the same call.
    /// </summary>
    internal static unsafe void FreeNodes(NativeCore.ayc* self, NativeStd.awx* p)
    {
        kol((NativeStd.azj*)p);
    }

    internal static unsafe void ClearSlot(NativeStd.axq** _Obj)
    {
    }

    internal static unsafe NativeStd.azb* GetBufferPointer(NativeStd.azb* _Val)
    {
        return _Val;
    }

    /// <summary>
    /// Destroys the buffer as an AString through nlz. The allocator argument is not used, and the
    /// storage itself is not freed here; DeleteBuffer adds that step.
    /// </summary>
    internal static unsafe void DestroyBuffer(ayu* _Al, NativeStd.azb* _Ptr)
    {
        nlz((AString*)_Ptr);
    }

    /// <summary>
    /// Swap step: the old slot value is saved first, then replaced with the value read through
    /// _New_val, and the old one is returned. Example: slot holds A and the new value is B, so the
    /// slot ends with B and A is returned. _New_val itself is not changed.
    /// </summary>
    internal static unsafe NativeStd.axq* ExchangePointer(NativeStd.axq** _Val, void** _New_val)
    {
        long previous = *(long*)_Val;
        *(long*)_Val = *(long*)_New_val;
        return (NativeStd.axq*)previous;
    }

    /// <summary>
    /// Runs kol on the object, then frees its 16-byte block only when bit 0 of flags is set. With
    /// flags = 0 the object is torn down in place and its storage is kept; with flags = 1 both
    /// happen. The pointer is returned either way and must not be used after a freeing call.
    /// </summary>
    internal static unsafe void* DeleteNodes(NativeStd.awx* self, uint flags)
    {
        kol((NativeStd.azj*)self);
        if ((flags & 1u) != 0u)
        {
            delete((void*)self, 16ul);
        }
        return (void*)self;
    }

    internal static unsafe void FreeNodeList(NativeStd.awx* self)
    {
        kol((NativeStd.azj*)self);
    }

    /// <summary>
    /// Copies count eight-byte elements, so count = 5 moves 40 bytes. memmove is used, so
    /// overlapping ranges copy correctly. The trivial flag does not change the path.
    /// </summary>
    internal static unsafe void CopyMemoryBlock(void* toObj, void* fromObj, ulong count, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool trivial)
    {
        memmove(toObj, fromObj, count * 8ul);
    }

    internal static unsafe void CopyMemoryBlockChecked(void* toObj, void* fromObj, ulong count, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool trivial)
    {
        memmove(toObj, fromObj, count * 8ul);
    }

    internal static unsafe NativeStd70.ayr* StoreAppRef(NativeStd70.ayr* self, NativeBlock011* _Ptr)
    {
        *(long*)self = (long)_Ptr;
        return self;
    }

    internal static unsafe NativeStd70.ays* StoreCommandRef(NativeStd70.ays* self, NativeBlock012* _Ptr)
    {
        *(long*)self = (long)_Ptr;
        return self;
    }

    /// <summary>
    /// Writes the ExternalApplication address into the block's first field; SetCommand does the
    /// same for ExternalCommand.
    /// </summary>
    internal static unsafe NativeBlock011* SetApplication(NativeBlock011* self, ExternalApplication* p)
    {
        *(long*)self = (long)p;
        return self;
    }

    internal static unsafe NativeBlock012* SetCommand(NativeBlock012* self, ExternalCommand* p)
    {
        *(long*)self = (long)p;
        return self;
    }

    internal static unsafe AStringLessWithCase* AsCaseInsensitiveComparer(NativeStd.axj* self)
    {
        return (AStringLessWithCase*)self;
    }

    /// <summary>
    /// Plain eight-byte copy, unlike CopyHandleValue, which sends the value through nqc first.
    /// </summary>
    internal static unsafe NativeStd70.atx* CopyHandle(axk* source, NativeStd70.atx* result)
    {
        *(long*)result = *(long*)source;
        return result;
    }

    internal static unsafe NativeStd70.atw* CopyWideHandle(awp* source, NativeStd70.atw* result)
    {
        *(long*)result = *(long*)source;
        return result;
    }

    internal static unsafe NativeStd.azk* AsNodeBase(NativeStd.azj* self)
    {
        return (NativeStd.azk*)self;
    }

    internal static unsafe azl* AsBufferBase(NativeStd.azj* self)
    {
        return (azl*)self;
    }

    internal static unsafe AStringLessWithCase* AsCaseComparer(NativeStd.azm* self)
    {
        return (AStringLessWithCase*)self;
    }

    internal static unsafe azl* AsBufferOwner(NativeStd.azn* self)
    {
        return (azl*)self;
    }

    /// <summary>
    /// The managed Guid is filled in place by kho; MarshalGuidTagged does the same with an extra
    /// tag argument that kho never receives.
    /// </summary>
    internal static unsafe void MarshalGuid(GUIDvalue* nativeObj, ref System.Guid managedObj)
    {
        kho(nativeObj, ref managedObj);
    }

    /// <summary>
    /// Guid is a value type, so assignment copies it; later changes to pPublicObj do not affect
    /// pProxyObj.
    /// </summary>
    internal static void CopyGuidToPublic(System.Guid pProxyObj, ref System.Guid pPublicObj)
    {
        var copy = pProxyObj;
        var value = copy;
        pPublicObj = value;
    }

    /// <summary>
    /// The default tag is passed to CopyStringCollection, which does not read it, so the result
    /// depends only on pPublicObj.
    /// </summary>
    internal static void ConvertCollectionToProxy(System.Collections.Generic.ICollection<string> pPublicObj, ref System.Collections.Generic.ICollection<string> pProxyObj)
    {
        _api_publictype_tag_icollection tag = default(_api_publictype_tag_icollection);
        CopyStringCollection(pPublicObj, ref pProxyObj, tag);
    }

    /// <summary>
    /// The set tag and convParam go to kqe with the collection, which does the native conversion;
    /// nothing is done in managed code before or after the call.
    /// </summary>
    internal static unsafe void ConvertCollectionToNative(ref System.Collections.Generic.ICollection<string> managedObj, crs_impl.avq* nativeObj, ManagedProxyToNativeParameter convParam)
    {
        _api_proxytype_tag_set tag = default(_api_proxytype_tag_set);
        kqe(ref managedObj, nativeObj, convParam, tag);
    }

    internal static unsafe void ReleaseEntryNode(NativeCore.ayq* self, NativeStd.awy* p)
    {
        kpx(p);
    }

    internal static unsafe AString* GetBufferAsString(NativeStd.azb* _Val)
    {
        return (AString*)_Val;
    }

    internal static unsafe NativeStd.axq** GetSlotPointer(NativeStd.axq** _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.ayz* InitPairFirstRef(NativeStd.ayz* self, AString* _This_arg)
    {
        *(long*)self = (long)_This_arg;
        return self;
    }

    internal static unsafe NativeStd.ayz* GetPairPointer(NativeStd.ayz* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Forwards the piecewise pair construction at _Ptr to kqg; the pair's first part comes from
    /// firstArgs, which InitPairFirst or ConstructPairFirstExact prepare as a stored AString
    /// pointer.
    /// </summary>
    internal static unsafe void ConstructPairFirst(ayu* _Al, NativeStd.azb* _Ptr, NativeStd.piecewise_construct_t* piecewise, NativeStd.ayz* firstArgs, NativeStd.ValueMover* secondArgs)
    {
        kqg(_Al, _Ptr, piecewise, firstArgs, secondArgs);
    }

    internal static unsafe void AssignSlot(NativeStd.axq** _Obj, NativeStd.axq** source)
    {
        *(long*)_Obj = *(long*)source;
    }

    internal static unsafe NativeStd.axq** GetSlotRef(NativeStd.axq** _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.aza* InitPairSecondRef(NativeStd.aza* self, AString* _This_arg)
    {
        *(long*)self = (long)_This_arg;
        return self;
    }

    internal static unsafe NativeStd.aza* GetSecondPointer(NativeStd.aza* _Arg)
    {
        return _Arg;
    }

    internal static unsafe void ConstructPairSecond(ayu* _Al, NativeStd.azb* _Ptr, NativeStd.piecewise_construct_t* piecewise, NativeStd.aza* firstArgs, NativeStd.ValueMover* secondArgs)
    {
        kqk(_Al, _Ptr, piecewise, firstArgs, secondArgs);
    }

    internal static unsafe void DestroyBufferPtr(ayu* self, NativeStd.azb* p)
    {
        nlz((AString*)p);
    }

    internal static unsafe NativeStd.azk* GetListPointer(NativeStd.azk* _Val)
    {
        return _Val;
    }

    internal static unsafe void* DeleteBuffer(NativeStd.azb* self, uint flags)
    {
        nlz((AString*)self);
        if ((flags & 1u) != 0u)
        {
            delete((void*)self, 16ul);
        }
        return (void*)self;
    }

    internal static unsafe void ReleaseBuffer(NativeStd.azb* self)
    {
        nlz((AString*)self);
    }

    /// <summary>
    /// Subtracting the two stored addresses gives a byte distance, and the shift by 3 divides it by
    /// eight, giving a count of eight-byte elements. Example: 0x1040 − 0x1000 = 64 bytes, and 64
    /// &gt;&gt; 3 = 8. Subtraction binds tighter than the shift, so no parentheses are needed. A
    /// negative difference stays negative because the shift is arithmetic on long.
    /// </summary>
    internal static unsafe long DistanceHandles(NativeStd70.atx* self, NativeStd70.atx* _Right)
    {
        return *(long*)self - *(long*)_Right >> 3;
    }

    internal static unsafe long DistanceWideHandles(NativeStd70.atw* self, NativeStd70.atw* _Right)
    {
        return *(long*)self - *(long*)_Right >> 3;
    }

    internal static unsafe azl* AsLinkBase(NativeStd.azj* self)
    {
        return (azl*)self;
    }

    internal static unsafe azl* GetAllocatorRef(azl* self, azl* _Al)
    {
        return self;
    }

    internal static unsafe azl* AsAllocatorBase(NativeStd.azn* self)
    {
        return (azl*)self;
    }

    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe azl* AssignAllocator(azl* self, azl* other)
    {
        return self;
    }

    internal static unsafe void MarshalGuidTagged(GUIDvalue* nativeObj, ref System.Guid managedObj, _api_proxytype_tag_guidvalue tag)
    {
        kho(nativeObj, ref managedObj);
    }

    internal static void CopyGuidToPublicImplicit(System.Guid proxyObj, ref System.Guid publicObj, _api_publictype_tag_implicit tag)
    {
        var copy = proxyObj;
        var value = copy;
        publicObj = value;
    }

    /// <summary>
    /// A null source yields a null result, not an empty list. Otherwise a new List sized to the
    /// source Count receives every element in enumeration order; duplicates and null strings are
    /// kept as they are.
    /// </summary>
    internal static void CopyStringCollection(System.Collections.Generic.ICollection<string> publicCollection, ref System.Collections.Generic.ICollection<string> proxyCollection, _api_publictype_tag_icollection tag)
    {
        if (publicCollection == null)
        {
            proxyCollection = null;
        }
        else
        {
            // The list is assigned to proxyCollection before any element is copied, so the ref
            // already points at the new list while it fills.
            proxyCollection = new System.Collections.Generic.List<string>(publicCollection.Count);
            System.Collections.Generic.IEnumerator<string> enumerator = publicCollection.GetEnumerator();
            try
            {
                while (enumerator.MoveNext())
                {
                    string value = enumerator.Current;
                    proxyCollection.Add(value);
                }
            }
            finally
            {
                // The enumerator is disposed in the finally block, so it is released even if
                // MoveNext or Add throws.
                if (enumerator != null)
                {
                    enumerator.Dispose();
                }
            }
        }
    }

    /// <summary>
    /// The exact-args tag only selects this overload; the method stores _This_arg the same way
    /// InitPairFirstRef does.
    /// </summary>
    internal static unsafe NativeStd.ayz* ConstructPairFirstExact(NativeStd.ayz* self, NativeStd._Exact_args_t exactArgs, AString* _This_arg)
    {
        *(long*)self = (long)_This_arg;
        return self;
    }

    internal static unsafe NativeStd.axq** GetSlotPointerVal(NativeStd.axq** _Val)
    {
        return _Val;
    }

    internal static unsafe NativeStd.axq** GetSlotPointerArg(NativeStd.axq** _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.aza* ConstructPairSecondExact(NativeStd.aza* self, NativeStd._Exact_args_t exactArgs, AString* _This_arg)
    {
        *(long*)self = (long)_This_arg;
        return self;
    }

    internal static unsafe void DestroyTag(NativeStd.azs* self)
    {
    }

    internal static unsafe void DestroyUnit(NativeCore.azu* self)
    {
    }

    internal static unsafe NativeStd.azw* GetEndIterator(NativeStd.azj* self, NativeStd.azw* result)
    {
        return result;
    }

    internal static unsafe void DestroyMarker(NativeCore.azx* self)
    {
    }

    /// <summary>
    /// Reads the stored eight bytes back as a node pointer; a slot that was zeroed gives null.
    /// </summary>
    internal static unsafe NativeStd.awx* GetNodeHandle(NativeCore.aww* self)
    {
        return (NativeStd.awx*)*(long*)self;
    }

    internal static unsafe NativeStd.azw* AsIteratorBase(NativeStd.azj* self)
    {
        return (NativeStd.azw*)self;
    }

    internal static unsafe NativeStd.azw* AsIteratorBaseAlt(NativeStd.azy* self)
    {
        return (NativeStd.azw*)self;
    }

    internal static unsafe AString* GetStringValue(AString* t)
    {
        return t;
    }

    internal static unsafe NativeStd.baa* InitStringRef(NativeStd.baa* self, AString* _Arg)
    {
        *(long*)self = (long)_Arg;
        return self;
    }

    internal static unsafe NativeStd.bab* InitStringRefAlt(NativeStd.bab* self, AString* _Arg)
    {
        *(long*)self = (long)_Arg;
        return self;
    }

    /// <summary>
    /// Same swap rule as ExchangePointer but for node slots: returns the previous value and leaves
    /// the slot holding the value read through _New_val.
    /// </summary>
    internal static unsafe NativeStd.azr* ExchangeNodePointer(NativeStd.azr** _Val, NativeStd.azr** _New_val)
    {
        long previous = *(long*)_Val;
        *(long*)_Val = *(long*)_New_val;
        return (NativeStd.azr*)previous;
    }

    internal static unsafe void ClearNodePointer(NativeStd.azr** _Obj)
    {
    }

    internal static unsafe azl* GetAllocatorArg(azl* _Arg)
    {
        return _Arg;
    }

    internal static unsafe AStringLessWithCase* GetComparerArg(AStringLessWithCase* _Arg)
    {
        return _Arg;
    }

    internal static unsafe void AssignSlotRef(NativeStd.axq** _Obj, NativeStd.axq** source)
    {
        *(long*)_Obj = *(long*)source;
    }

    internal static unsafe NativeStd.auc* InitIterator(NativeStd.auc* self, NativeStd.azr* node, NativeStd.azk* list)
    {
        *(long*)self = (long)node;
        return self;
    }

    internal static unsafe NativeStd.bad* InitNodeIterator(NativeStd.bad* self, NativeStd.azr* _Pnode, NativeStd.azk* _Plist)
    {
        *(long*)self = (long)_Pnode;
        return self;
    }

    internal static unsafe NativeStd.azk* AsListBase(NativeStd.azj* self)
    {
        return (NativeStd.azk*)self;
    }

    internal static unsafe ayu* GetAllocatorSelf(ayu* self)
    {
        return self;
    }

    /// <summary>
    /// Returns the AString pointer stored by InitPairFirst or its variants; GetPairSecond reads the
    /// second-part slot in the same way.
    /// </summary>
    internal static unsafe AString* GetPairFirst(NativeStd.ayz* _Tuple)
    {
        return (AString*)*(long*)_Tuple;
    }

    internal static unsafe AString* GetPairSecond(NativeStd.aza* _Tuple)
    {
        return (AString*)*(long*)_Tuple;
    }

    internal static unsafe AString* GetStringVal(AString* _Val)
    {
        return _Val;
    }

    internal static unsafe void DestroyString(azl* _Al, AString* _Ptr)
    {
        nlz(_Ptr);
    }

    internal static unsafe NativeStd.azw* GetIteratorArg(NativeStd.azw* _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.axq* ExchangeSlot(NativeStd.axq** _Val, NativeStd.axq** _New_val)
    {
        long previous = *(long*)_Val;
        *(long*)_Val = *(long*)_New_val;
        return (NativeStd.axq*)previous;
    }

    internal static unsafe void AssignNodePointer(NativeStd.azr** _Obj, NativeStd.azr** source)
    {
        *(long*)_Obj = *(long*)source;
    }

    internal static unsafe NativeCore.azu* GetUnitArg(NativeCore.azu* _Arg)
    {
        return _Arg;
    }

    internal static unsafe bool* GetBoolArg(bool* _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.azk* GetListArg(NativeStd.azk* _Val)
    {
        return _Val;
    }

    internal static unsafe AString* GetStringArg(AString* _Val)
    {
        return _Val;
    }

    internal static unsafe NativeStd.ayz* GetPairArg(NativeStd.ayz* _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.aza* GetSecondArg(NativeStd.aza* _Arg)
    {
        return _Arg;
    }

    internal static unsafe void DestroyStringPtr(azl* self, AString* p)
    {
        nlz(p);
    }

    /// <summary>
    /// Reads the value in self's first eight bytes and passes it, together with self viewed as an
    /// azl, to kuu; the node kuu returns is returned unchanged. InsertString below does exactly the
    /// same.
    /// </summary>
    internal static unsafe NativeStd.azr* InsertAtEnd(NativeStd.azj* self, AString* _Val)
    {
        long head = *(long*)self;
        return kuu((azl*)self, head, _Val);
    }

    internal static unsafe NativeStd.azr** GetNodeSlot(NativeStd.azr** _Val)
    {
        return _Val;
    }

    internal static unsafe NativeStd.azr** GetNodeSlotArg(NativeStd.azr** _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.auc* GetIteratorArgTwo(NativeStd.auc* _Arg)
    {
        return _Arg;
    }

    internal static unsafe bool* GetBoolArgTwo(bool* _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.azr* ExchangeNodeSlot(NativeStd.azr** _Val, void** _New_val)
    {
        long previous = *(long*)_Val;
        *(long*)_Val = *(long*)_New_val;
        return (NativeStd.azr*)previous;
    }

    internal static unsafe void DetachNode(NativeStd.azk* self, NativeStd.azr* _Ptr)
    {
    }

    internal static unsafe AString* GetStringArgTwo(AString* _Val)
    {
        return _Val;
    }

    /// <summary>
    /// Equality is decided by nry alone; the iterator object self is not consulted.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool AreStringsEqual(NativeStd.azw* self, AString* _Left, AString* _Right)
    {
        return nry(_Left, _Right);
    }

    /// <summary>
    /// Replaces the first field of self with the value krx returns, without releasing what was
    /// stored there.
    /// </summary>
    internal static unsafe void ResetList(NativeStd.azj* self)
    {
        *(long*)self = krx((azl*)self);
    }

    internal static unsafe NativeStd.azr* InsertString(NativeStd.azj* self, AString* value)
    {
        long head = *(long*)self;
        return kuu((azl*)self, head, value);
    }

    internal static unsafe NativeStd.azr** GetNodeArg(NativeStd.azr** _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Copies source into the string at _Ptr through mbq. The allocator argument is unused, and
    /// AssignStringPtr, AssignStringAt and AssignStringAtAlt make the same call.
    /// </summary>
    internal static unsafe void AssignString(azl* _Al, AString* _Ptr, AString* source)
    {
        mbq(_Ptr, source);
    }

    internal static unsafe void AssignNodeSlot(NativeStd.azr** _Obj, NativeStd.azr** source)
    {
        *(long*)_Obj = *(long*)source;
    }

    internal static unsafe NativeStd.azr** GetNodeSlotRef(NativeStd.azr** _Arg)
    {
        return _Arg;
    }

    internal static unsafe AString* GetStringArgThree(AString* _Arg)
    {
        return _Arg;
    }

    internal static unsafe void AssignStringPtr(azl* self, AString* p, AString* source)
    {
        mbq(p, source);
    }

    internal static unsafe NativeStd.azw* GetIteratorArgThree(NativeStd.azw* _Arg)
    {
        return _Arg;
    }

    internal static unsafe azl* GetAllocatorIdentity(azl* self)
    {
        return self;
    }

    internal static unsafe void AssignStringAt(azl* _Al, AString* _Ptr, AString* source)
    {
        mbq(_Ptr, source);
    }

    internal static unsafe void AssignStringAtAlt(azl* self, AString* p, AString* source)
    {
        mbq(p, source);
    }

    /// <summary>
    /// The second string is first passed through nly, then nua compares the first string against
    /// that result; a negative return means first sorts before second. Example: nua returning −1
    /// gives true, and 0 or 1 gives false, so equal strings are never less than each other.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsLessCaseInsensitive(AStringLessWithCase* self, AString* first, AString* second)
    {
        return (byte)(nua(first, nly(second)) < 0 ? 1 : 0) != 0;
    }

    internal static unsafe void NoOpRelease(void* pointer, ulong size)
    {
    }

    internal static unsafe NativeStd.ss* GetStringAllocator(NativeStd.ss* self, NativeStd.ss* _Al)
    {
        return self;
    }

    internal static unsafe NativeStd.ss* GetStringAllocatorArg(NativeStd.ss* _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.ayg* GetCharAllocator(NativeStd.ayg* self, NativeStd.ayg* _Al)
    {
        return self;
    }

    internal static unsafe void NoOpIteratorBase(NativeStd._Iterator_base0* self, void* container)
    {
    }

    internal static unsafe NativeStd.ayg* GetCharAllocatorArg(NativeStd.ayg* _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.ayg* GetCharAllocatorArgTwo(NativeStd.ayg* _Arg)
    {
        return _Arg;
    }

    internal static unsafe NativeStd.axz* GetTreeNodeArg(NativeStd.axz* _Val)
    {
        return _Val;
    }

    internal static unsafe NativeStd.axz* GetTreeNodeArgTwo(NativeStd.axz* _Val)
    {
        return _Val;
    }

    internal static unsafe char** GetCharPtrArg(char** _Arg)
    {
        return _Arg;
    }

    internal static unsafe void AssignCharPtr(char** _Obj, char** source)
    {
        *(long*)_Obj = *(long*)source;
    }

    internal static unsafe void NoOpContainerBase(NativeStd._Container_base0* self, NativeStd._Container_base0* other)
    {
    }

    internal static unsafe void NoOpAllocatorPair(NativeStd.ava* self, NativeStd.ava* _Right)
    {
    }

    /// <summary>
    /// Reports long.MaxValue as the maximum count; GetMaxSizeValue reports one less, and GetMaxSize
    /// reports ulong.MaxValue.
    /// </summary>
    internal static unsafe ulong GetCharMaxSize(NativeStd.ayg* allocator)
    {
        return 9223372036854775807ul;
    }

    internal static unsafe NativeStd.ayg* AsCharAllocator(NativeStd.bar* self)
    {
        return (NativeStd.ayg*)self;
    }

    internal static unsafe NativeStd.ayg* AsCharAllocatorAlt(NativeStd.ava* self)
    {
        return (NativeStd.ayg*)self;
    }

    internal static unsafe ulong GetMaxSizeValue(NativeStd.ava* self)
    {
        return 9223372036854775806ul;
    }

    /// <summary>
    /// Turns a character count into a byte count, since each char is two bytes. Example: 10 gives
    /// 20. Counts above long.MaxValue are passed to kxk before the multiplication.
    /// </summary>
    internal static ulong ComputeDoubleCount(ulong _Count)
    {
        if (_Count > 9223372036854775807ul)
        {
            kxk();
        }
        return _Count * 2ul;
    }

    internal static unsafe char* AllocateCharBuffer(NativeStd.ayg* self, ulong _Count)
    {
        ulong num = ComputeDoubleCount(_Count);
        void* result;
        // 4096 bytes and above use kxl, smaller nonzero sizes use @new, and the result of each
        // path must be released through the matching routine.
        if (num >= 4096ul)
        {
            result = kxl(num);
        }
        else if (num != 0ul)
        {
            result = @new(num);
        }
        else
        {
            result = null;
        }
        return (char*)result;
    }

    /// <summary>
    /// Reads the count through the pointer and defers to AllocateCharBuffer, so the same size
    /// thresholds apply.
    /// </summary>
    internal static unsafe char* AllocateCharBufferFromPtr(NativeStd.ayg* _Al, ulong* _Count)
    {
        return AllocateCharBuffer(_Al, (ulong)(*(long*)_Count));
    }

    /// <summary>
    /// Allocates one element more than *_Capacity and then restores the stored value. Example:
    /// capacity 7 allocates 8 chars (16 bytes) and leaves *_Capacity at 7. The temporary change is
    /// visible through the pointer while the allocation runs.
    /// </summary>
    internal static unsafe char* AllocateCharBufferCapacity(NativeStd.ayg* _Al, ulong* _Capacity)
    {
        *(long*)_Capacity = *(long*)_Capacity + 1L;
        char* result = AllocateCharBuffer(_Al, (ulong)(*(long*)_Capacity));
        *(long*)_Capacity = *(long*)_Capacity + -1L;
        return result;
    }

    internal static unsafe char* GetCharPointer(char* _Ptr)
    {
        return _Ptr;
    }

    internal static unsafe char** GetCharPtrVal(char** _Val)
    {
        return _Val;
    }

    internal static unsafe char** GetCharPtrArgTwo(char** _Arg)
    {
        return _Arg;
    }

    internal static unsafe void AssignCharPtrAlt(char** _Obj, char** source)
    {
        *(long*)_Obj = *(long*)source;
    }

    internal static unsafe ulong GetMaxSize(NativeStd.ss* allocator)
    {
        return ulong.MaxValue;
    }

    internal static unsafe NativeStd.ss* AsStringAllocator(NativeStd.sr* self)
    {
        return (NativeStd.ss*)self;
    }

    internal static unsafe NativeStd.ss* AsStringAllocatorAlt(NativeStd.gk* self)
    {
        return (NativeStd.ss*)self;
    }

    /// <summary>
    /// Compares the two values as unsigned and returns the pointer to the larger one; on a tie
    /// _Left is returned.
    /// </summary>
    internal static unsafe ulong* MaxPointer(ulong* _Left, ulong* _Right)
    {
        ulong* result;
        if ((ulong)(*(long*)_Left) >= (ulong)(*(long*)_Right))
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
    /// Returns the pointer to the smaller value; on a tie _Left is returned as well, because the
    /// test is _Right &gt;= _Left.
    /// </summary>
    internal static unsafe ulong* MinPointer(ulong* _Left, ulong* _Right)
    {
        ulong* result;
        if ((ulong)(*(long*)_Right) >= (ulong)(*(long*)_Left))
        {
            result = _Left;
        }
        else
        {
            result = _Right;
        }
        return result;
    }

    internal static unsafe ulong GetMaxSizeGk(NativeStd.gk* self)
    {
        return 9223372036854775807ul;
    }

    internal static unsafe void* AllocateBytes(ulong _Bytes)
    {
        return @new(_Bytes);
    }

    internal static unsafe void* AllocateBytesChecked(ulong _Bytes)
    {
        if (_Bytes >= 4096ul)
        {
            return kxl(_Bytes);
        }
        if (_Bytes != 0ul)
        {
            return @new(_Bytes);
        }
        return null;
    }

    internal static ulong GetCountValue(ulong _Count)
    {
        return _Count;
    }

    internal static unsafe sbyte* AllocateSbyteBuffer(NativeStd.ss* self, ulong _Count)
    {
        void* result;
        if (_Count >= 4096ul)
        {
            result = kxl(_Count);
        }
        else if (_Count != 0ul)
        {
            result = @new(_Count);
        }
        else
        {
            result = null;
        }
        return (sbyte*)result;
    }

    /// <summary>
    /// Reads the count through the pointer, then follows the same three-way rule as
    /// AllocateSbyteBuffer.
    /// </summary>
    internal static unsafe sbyte* AllocateSbyteBufferFromPtr(NativeStd.ss* _Al, ulong* _Count)
    {
        ulong num = (ulong)(*(long*)_Count);
        void* result;
        if (num >= 4096ul)
        {
            result = kxl(num);
        }
        else if (num != 0ul)
        {
            result = @new(num);
        }
        else
        {
            result = null;
        }
        return (sbyte*)result;
    }

    internal static unsafe sbyte* AllocateSbyteBufferCapacity(NativeStd.ss* _Al, ulong* _Capacity)
    {
        *(long*)_Capacity = *(long*)_Capacity + 1L;
        ulong num = (ulong)(*(long*)_Capacity);
        void* result;
        if (num >= 4096ul)
        {
            result = kxl(num);
        }
        else if (num != 0ul)
        {
            result = @new(num);
        }
        else
        {
            result = null;
        }
        *(long*)_Capacity = *(long*)_Capacity + -1L;
        return (sbyte*)result;
    }

    internal static unsafe sbyte** GetSbytePtr(sbyte** _Val)
    {
        return _Val;
    }

    internal static unsafe sbyte** GetSbytePtrArg(sbyte** _Arg)
    {
        return _Arg;
    }

    internal static unsafe void AssignSbytePtr(sbyte** _Obj, sbyte** source)
    {
        *(long*)_Obj = *(long*)source;
    }

    internal static unsafe sbyte* GetSbytePointer(sbyte* _Ptr)
    {
        return _Ptr;
    }

    internal static unsafe NativeStd.ayg* AsCharAllocatorBase(NativeStd.bar* self)
    {
        return (NativeStd.ayg*)self;
    }

    internal static unsafe NativeStd.ayg* AsCharAllocatorBaseAlt(NativeStd.ava* self)
    {
        return (NativeStd.ayg*)self;
    }

    internal static unsafe void NoOpCharPtr(char** _Obj)
    {
    }

    internal static unsafe void NoOpTreeBxty(NativeStd.axz._Bxty* self)
    {
    }

    internal static unsafe void NoOpTreeNode(NativeStd.axz* self)
    {
    }

    internal static unsafe void NoOpCharAllocator(NativeStd.bar* self)
    {
    }

    internal static unsafe void NoOpContainerFake(NativeStd._Container_base0* self, NativeStd._Fake_allocator* allocator)
    {
    }

    internal static unsafe void NoOpTreeNodeAlt(NativeStd.axz* self)
    {
    }

    /// <summary>
    /// Copies one 16-bit character value; CopySbyte below copies a single byte.
    /// </summary>
    internal static unsafe void CopyChar(char* _Left, char* _Right)
    {
        *(short*)_Left = *(short*)_Right;
    }

    internal static unsafe void NoOpRxBxty(NativeStd.rx._Bxty* self)
    {
    }

    internal static unsafe void NoOpRx(NativeStd.rx* self)
    {
    }

    internal static unsafe void NoOpSr(NativeStd.sr* self)
    {
    }

    internal static unsafe NativeStd.ss* AsStringAllocatorBase(NativeStd.sr* self)
    {
        return (NativeStd.ss*)self;
    }

    internal static unsafe NativeStd.ss* AsStringAllocatorBaseAlt(NativeStd.gk* self)
    {
        return (NativeStd.ss*)self;
    }

    internal static unsafe void NoOpSbytePtr(sbyte** _Obj)
    {
    }

    internal static unsafe void NoOpRxAlt(NativeStd.rx* self)
    {
    }

    internal static unsafe void CopySbyte(sbyte* _Left, sbyte* _Right)
    {
        *_Left = *_Right;
    }

    internal static unsafe AString* GetStringArgFour(AString* _Arg)
    {
        return _Arg;
    }

    internal static unsafe void delete(void* pointer, void* place, NativeHost.__clr_placement_new_t tag)
    {
    }

    /// <summary>
    /// Placement form: no memory is obtained, and the supplied address is returned as the object
    /// location. The matching delete overload above does nothing.
    /// </summary>
    internal static unsafe void* AllocatePlacement(ulong size, void* _Where, NativeHost.__clr_placement_new_t tag)
    {
        return _Where;
    }

    /// <summary>
    /// Clears the slot to zero, which is the empty state that HasValue and HasPointer report as
    /// false.
    /// </summary>
    internal static unsafe bcw* ZeroHandle(bcw* self)
    {
        *(long*)self = 0L;
        return self;
    }

    /// <summary>
    /// Tears down the view through nug, then frees its 24-byte block only when bit 0 of flags is
    /// set; the address is returned in both cases.
    /// </summary>
    internal static unsafe void* DeleteView(UIView* self, uint flags)
    {
        nug(self);
        if ((flags & 1u) != 0u)
        {
            delete((void*)self, 24ul);
        }
        return (void*)self;
    }

    internal static unsafe NativeBlock122* ZeroHandleAlt(NativeBlock122* self)
    {
        *(long*)self = 0L;
        return self;
    }

    internal static unsafe bcz* ZeroHandleTwo(bcz* self)
    {
        *(long*)self = 0L;
        return self;
    }

    /// <summary>
    /// Records bChange in the first byte. When it is true, nuf is called at once with the negation
    /// of what nvd returns. Example: nvd reporting true leads to nuf(false). ApplyDuctOptionFlag
    /// repeats the step later based on this stored byte.
    /// </summary>
    internal static unsafe placeAirTerminalOnDuctOptionHelper* SetDuctOptionFlag(placeAirTerminalOnDuctOptionHelper* self, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool bChange)
    {
        *(byte*)self = (bChange ? ((byte)1) : ((byte)0));
        if (bChange)
        {
            byte inverted = (byte)(!nvd() ? 1 : 0);
            nuf(inverted != 0);
        }
        return self;
    }

    /// <summary>
    /// Acts only if the byte stored by SetDuctOptionFlag is nonzero, and then makes the same nuf
    /// call with the negated nvd result. With the byte set to 0 both calls do nothing.
    /// </summary>
    internal static unsafe void ApplyDuctOptionFlag(placeAirTerminalOnDuctOptionHelper* self)
    {
        if (*(byte*)self != 0)
        {
            byte inverted = (byte)(!nvd() ? 1 : 0);
            nuf(inverted != 0);
        }
    }

    /// <summary>
    /// Compares the stored addresses and negates the result, so this is true exactly when
    /// AreIteratorsEqual is false.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool AreIteratorsDifferent(NativeStd70.bda* self, NativeStd70.bda* _Right)
    {
        return (byte)((byte)(*(long*)self == *(long*)_Right ? 1 : 0) == 0 ? 1 : 0) != 0;
    }

    /// <summary>
    /// The iterator's stored value is the element address itself, read back as a CommandWithSGO
    /// pointer without any offset.
    /// </summary>
    internal static unsafe CommandWithSGO* GetCommandWithSGO(NativeStd70.bda* self)
    {
        return (CommandWithSGO*)*(long*)self;
    }

    /// <summary>
    /// Builds the iterator from the source's stored value passed through nqc; CopyHandleIteratorAlt
    /// copies the value directly.
    /// </summary>
    internal static unsafe NativeStd70.bda* CopyHandleIterator(bcz* source, NativeStd70.bda* result)
    {
        *(long*)result = nqc(*(long*)source);
        return result;
    }

    internal static unsafe NativeStd70.bda* CopyHandleIteratorAlt(bcz* source, NativeStd70.bda* result)
    {
        *(long*)result = *(long*)source;
        return result;
    }

    /// <summary>
    /// True for any nonzero stored value and false only for zero, as left by ZeroHandleAlt.
    /// GetSIMPrep reads the same field without checking it.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool HasValue(NativeBlock122* self)
    {
        int result;
        if (0L == *(long*)self)
        {
            result = 0;
        }
        else
        {
            result = 1;
        }
        return (byte)result != 0;
    }

    internal static unsafe SIMPrep* GetSIMPrep(NativeBlock122* self)
    {
        return (SIMPrep*)*(long*)self;
    }

    /// <summary>
    /// These view-slot helpers can be combined to walk an array of CView pointers: compare the
    /// current position with an end position here, read the element address with GetViewPointer,
    /// then step with AdvanceView.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool AreViewsDifferent(NativeStd70.bcx* self, NativeStd70.bcx* _Right)
    {
        return (byte)((byte)(*(long*)self == *(long*)_Right ? 1 : 0) == 0 ? 1 : 0) != 0;
    }

    /// <summary>
    /// Moves forward by eight bytes, the size of one CView pointer. Example: 0x2000 becomes 0x2008.
    /// </summary>
    internal static unsafe NativeStd70.bcx* AdvanceView(NativeStd70.bcx* self)
    {
        *(long*)self = *(long*)self + 8L;
        return self;
    }

    /// <summary>
    /// Returns the current position as a CView** (the slot address, not the view); dereference it
    /// once to reach the CView pointer.
    /// </summary>
    internal static unsafe CView** GetViewPointer(NativeStd70.bcx* self)
    {
        return (CView**)*(long*)self;
    }

    /// <summary>
    /// Same as CopyHandleIterator but typed for view positions: the value goes through nqc, while
    /// CopyViewHandleAlt copies it directly.
    /// </summary>
    internal static unsafe NativeStd70.bcx* CopyViewHandle(bcw* source, NativeStd70.bcx* result)
    {
        *(long*)result = nqc(*(long*)source);
        return result;
    }

    internal static unsafe NativeStd70.bcx* CopyViewHandleAlt(bcw* source, NativeStd70.bcx* result)
    {
        *(long*)result = *(long*)source;
        return result;
    }

    internal static unsafe ShowButtonHandlerBase* GetShowButtonHandler(NativeBlock126* self)
    {
        return (ShowButtonHandlerBase*)*(long*)self;
    }

    /// <summary>
    /// Overwrites the stored handler pointer without deleting the previous one.
    /// </summary>
    internal static unsafe NativeBlock126* SetShowButtonHandler(NativeBlock126* self, ShowButtonHandlerBase* p)
    {
        *(long*)self = (long)p;
        return self;
    }

    /// <summary>
    /// Hands back the stored UIView pointer and zeroes the slot, so a later DeleteUIView on this
    /// slot finds zero and leaves the returned view alone. The caller then owns the view.
    /// </summary>
    internal static unsafe UIView* ReleaseUIView(xd* self)
    {
        long result = *(long*)self;
        *(long*)self = 0L;
        return (UIView*)result;
    }

    internal static unsafe UIView* GetUIView(xd* self)
    {
        return (UIView*)*(long*)self;
    }

    /// <summary>
    /// Destroys and frees the held view, then zeroes the slot, so calling it twice is harmless
    /// because the second call sees zero.
    /// </summary>
    internal static unsafe void DeleteUIView(xd* self)
    {
        UIView* ptr = (UIView*)*(long*)self;
        // A zero slot skips both nug and delete; the reset below still runs.
        if (ptr != null)
        {
            nug(ptr);
            delete((void*)ptr, 24ul);
        }
        *(long*)self = 0L;
    }

    /// <summary>
    /// Stores p as the owned view without destroying the previous one; to replace a view, call
    /// DeleteUIView first.
    /// </summary>
    internal static unsafe xd* SetUIView(xd* self, UIView* p)
    {
        *(long*)self = (long)p;
        return self;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool HasPointer(NativeStd.ake* self)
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
        return (byte)result != 0;
    }

    /// <summary>
    /// Moves count eight-byte elements with memmove, so 3 elements is 24 bytes; the trivial flag is
    /// ignored, as in CopyMemoryBlock.
    /// </summary>
    internal static unsafe void CopyMemoryBlockUnmanaged(void* toObj, void* fromObj, ulong count, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool trivial)
    {
        memmove(toObj, fromObj, count * 8ul);
    }

    internal static unsafe void NoOpDeallocate(ulong count, void* buffer)
    {
    }

    internal static unsafe void NoOpDeallocateAlt(ulong count, void* buffer)
    {
    }

    /// <summary>
    /// Equal only when both iterators hold the same address.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool AreIteratorsEqual(NativeStd70.bda* self, NativeStd70.bda* _Right)
    {
        return (byte)(*(long*)self == *(long*)_Right ? 1 : 0) != 0;
    }

    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe NativeStd70.bda* AssignIterator(NativeStd70.bda* self, NativeStd70.bda* _Iter)
    {
        *(long*)self = *(long*)_Iter;
        return self;
    }

    /// <summary>
    /// Points the iterator straight at the given element.
    /// </summary>
    internal static unsafe NativeStd70.bda* AssignCommandIterator(NativeStd70.bda* self, CommandWithSGO* _Ptr)
    {
        *(long*)self = (long)_Ptr;
        return self;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool AreViewsEqual(NativeStd70.bcx* self, NativeStd70.bcx* _Right)
    {
        return (byte)(*(long*)self == *(long*)_Right ? 1 : 0) != 0;
    }

    internal static unsafe NativeStd70.bcx* AssignViewPointer(NativeStd70.bcx* self, CView** _Ptr)
    {
        *(long*)self = (long)_Ptr;
        return self;
    }

    internal static unsafe Editor* GetEditor(NativeStd.amx* self)
    {
        return (Editor*)*(long*)self;
    }

    internal static unsafe CommandWithSGO* GetCommandWithSGOAlt(NativeStd70.bda* self)
    {
        return (CommandWithSGO*)*(long*)self;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsNullUIView(xd* self, void* nullValue)
    {
        return (byte)(*(long*)self == 0L ? 1 : 0) != 0;
    }

    /// <summary>
    /// The proxy starts as null and is filled by lbl with the owner tag, then converted to the
    /// public UIView. The intermediate proxy is local and not returned.
    /// </summary>
    internal static unsafe void MarshalUIViewOut(xd* nativeObj, ref Autodesk.Revit.UI.UIView managedObj)
    {
        Autodesk.Revit.Proxy.UI.UIViewProxy proxyObj = null;
        _api_proxytype_tag_owner ownerTag = default(_api_proxytype_tag_owner);
        lbl(nativeObj, ref proxyObj, ownerTag);
        ConvertUIViewToPublic(proxyObj, ref managedObj);
    }

    /// <summary>
    /// Same two steps as MarshalUIViewOut, but the proxy filled by lbl is also left in the caller's
    /// proxyObj.
    /// </summary>
    internal static unsafe void MarshalUIViewOutViaProxy(xd* nativeObj, ref Autodesk.Revit.Proxy.UI.UIViewProxy proxyObj, ref Autodesk.Revit.UI.UIView managedObj)
    {
        _api_proxytype_tag_owner ownerTag = default(_api_proxytype_tag_owner);
        lbl(nativeObj, ref proxyObj, ownerTag);
        ConvertUIViewToPublic(proxyObj, ref managedObj);
    }

    /// <summary>
    /// Stops after lbl, giving the proxy type only with no public conversion.
    /// </summary>
    internal static unsafe void MarshalUIViewToProxy(xd* nativeObj, ref Autodesk.Revit.Proxy.UI.UIViewProxy managedObj)
    {
        _api_proxytype_tag_owner ownerTag = default(_api_proxytype_tag_owner);
        lbl(nativeObj, ref managedObj, ownerTag);
    }
}
